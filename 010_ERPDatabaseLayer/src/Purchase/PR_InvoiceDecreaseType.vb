Namespace Purchase
''' <summary>
''' Data-access class for the PR_InvoiceDecreaseType table, exposing its column names as constants
''' and wrapping insert, update, delete, select and a name-uniqueness check. Insert_, Update_ and
''' Delete_ run on the Connection and Transaction the caller supplies through the constructor or
''' properties and never open or commit anything themselves. The select methods and IsUnique_RowName
''' instead open their own connection from ERP_Common.PublicVariables.CnString and close it again.
''' Rows are stamped with, or filtered by, the current company and user read from
''' ERP_Common.PublicVariables. Every method records failures in the shared
''' ERP_Common.PublicVariables.Err_ object; the write methods and IsUnique_RowName then return
''' False, while the selects rethrow.
''' </summary>
Public Class PR_InvoiceDecreaseType
    ''' <summary>
    ''' Prefix joined with the method name to fill Err_.ErrRutine, so a logged error names the
    ''' routine it came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceDecreaseType."
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Const TableName_ As String = "PR_InvoiceDecreaseType"
    ''' <summary>
    ''' Column names, used as field names for the SQL builder and, prefixed with "@", as parameter
    ''' names; renaming a column means changing it here and in the literal SQL of Select_All and
    ''' IsUnique_RowName.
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
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' Assigned to every write command; it must belong to Connection, or SqlClient rejects the
    ''' command.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' The write methods never open this connection, so the caller must open it first; otherwise
    ''' ExecuteNonQuery throws, the error lands in Err_ and the method returns False.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        ' Stores the shared connection and transaction that Insert_, Update_ and Delete_ will all
        ' run on.
        Me.Transaction = _Transaction
        Me.Connection = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, so they must be set through the properties
    ''' before any write method is called.
    ''' </summary>
    Public Sub New()
        'nothing
    End Sub
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Becomes True only once ExecuteNonQuery has finished without an exception.
        Dim RetBoolean As Boolean = False
        ' Created up front so the Finally block always has a command to dispose, even when
        ' building the real one fails.
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            ' A missing current company or user makes this line throw, which the general Catch
            ' records before the method returns False.
            Dim CurrentGN_Company_ID As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            ' Date and time are stored as formatted strings from the library, not as SQL dates.
            Dim CurrentFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim CurrentFTime As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Parallel arrays: name i pairs with value i, seven pairs in all. IsActive,
            ' RowUpdateVersion and the server timestamps are not supplied on insert.
            Dim arrFieldName() As Object = {GN_Company_ID, RowName, _
                                            RowDesc, UniqueIdentifierValue, _
                                            InsertedBy, FDateInsert, FTimeInsert}
            Dim arrValue() As Object = {CurrentGN_Company_ID, RowName_, _
                                        RowDesc_, UniqueIdentifierValue_, _
                                        CurrentUserID, CurrentFDate, CurrentFTime}
            ' The builder returns the command that is actually executed; connection, transaction
            ' and timeout are attached to it afterwards.
            Sql_Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, arrFieldName, arrValue)
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            ' Timeout in seconds for the write.
            Sql_Command.CommandTimeout = 300
            Sql_Command.ExecuteNonQuery()
            RetBoolean = True
        Catch ex As System.Data.SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                ' Joins the VB error number and the SqlException ErrorCode with a slash, for
                ' example "5/-2146232060".
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                ' The VB Err object is filled from the caught exception, so Err.Description
                ' carries its message.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Sql_Command.Dispose()
        End Try
        Return RetBoolean
    End Function
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        ' Success means only that the statement ran: a RowID_ that matches no row changes nothing
        ' and still returns True.
        Dim RetBoolean As Boolean = False
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim CurrentUserID As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim CurrentFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim CurrentFTime As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' The prefixed strings hold SQL expressions, GETDATE() and the stored RowUpdateVersion
            ' plus one, rather than data; how the prefix is handled rests with
            ' Build_Update_Command.
            Dim ServerDateTimeValue As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Eight column/value pairs in matching order; the audit fields record the current
            ' user, local date and time, and server time.
            Dim arrFieldName() As Object = {RowName, IsActive, RowDesc, _
                                            UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim arrValue() As Object = {RowName_, IsActive_, RowDesc_, _
                                        CurrentUserID, CurrentFDate, CurrentFTime, ServerDateTimeValue, RowUpdateVersion_Value}
            ' The WHERE text becomes "(RowID = @RowID)"; its parameter is added below, after the
            ' builder has produced the command.
            Sql_Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, arrFieldName, arrValue, "(" & RowID & " = @" & RowID & ")")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.CommandTimeout = 300
            Sql_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            Sql_Command.ExecuteNonQuery()
            RetBoolean = True
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Sql_Command.Dispose()
        End Try
        Return RetBoolean
    End Function
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        ' As with Update_, deleting a RowID that does not exist still returns True.
        Dim RetBoolean As Boolean = False
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            ' One name/value pair, from which the builder forms the delete condition on RowID.
            Dim arrFieldName() As Object = {RowID}
            Dim arrValue() As Object = {RowID_}
            Sql_Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, arrFieldName, arrValue)
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.CommandTimeout = 300
            Sql_Command.ExecuteNonQuery()
            RetBoolean = True
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Sql_Command.Dispose()
        End Try
        Return RetBoolean
    End Function
    '-------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        ' Reads through its own connection, independent of the Connection and Transaction
        ' properties.
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cnPR As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            cnPR.Open()
            Sql_Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & "=@" & RowID)
            Sql_Command.Connection = cnPR
            ' A longer timeout than the 300 seconds used by the writes.
            Sql_Command.CommandTimeout = 2000
            Sql_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            da.SelectCommand = Sql_Command
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrows after recording, so the caller receives the exception; Finally still
            ' disposes and closes.
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Sql_Command.Dispose()
            da.Dispose()
            ' Closes only when Open succeeded, since a failed Open leaves the connection closed.
            If cnPR.State = ConnectionState.Open Then cnPR.Close()
        End Try
        ' An unknown RowID yields a table with no rows.
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Builds an inner query over the current company's rows and wraps it so the caller's Where_
    ''' can filter on its columns.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cnPR As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim Str_IsActive As String = ""
            ' Any enum value other than the three cases leaves the filter empty, as for All.
            Select Case IsActive_
                Case Is = ERP_Common.Enums.IsActive.All : Str_IsActive = ""
                Case Is = ERP_Common.Enums.IsActive.OnlyActives : Str_IsActive = "and (A.IsActive=1)"
                Case Is = ERP_Common.Enums.IsActive.OnlyNotActives : Str_IsActive = "and (A.IsActive=0)"
            End Select
            Dim Sql_Qry_Select_ As String = ""
            ' The LEFT JOINs add user names as InsertedBy_N and UpdatedBy_N while keeping rows
            ' whose user id has no match, which get null names.
            Sql_Qry_Select_ &= "SELECT A.*" & vbCrLf
            Sql_Qry_Select_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_Qry_Select_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_Qry_Select_ &= "FROM PR_InvoiceDecreaseType A " & vbCrLf
            Sql_Qry_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_Qry_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Sql_Qry_Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Qry_Select_ &= Str_IsActive & vbCrLf

            ' Where_ is appended as raw text after "WHERE (1=1)", so it must be empty or begin
            ' with AND; for example "AND (InsertedBy_N LIKE N'A%')" filters on the joined alias,
            ' which is visible only because of the Q wrapper.
            Dim Sql_Qry As String = ""
            ' READ UNCOMMITTED makes the query read without waiting on locks, so it can return
            ' rows from transactions that are not yet committed.
            Sql_Qry &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Qry &= "SELECT * FROM " & vbCrLf
            Sql_Qry &= "(" & Sql_Qry_Select_ & ")Q" & vbCrLf
            Sql_Qry &= "WHERE (1=1) " & vbCrLf
            Sql_Qry &= Where_ & vbCrLf
            Sql_Qry &= "" & vbCrLf
            cnPR.Open()
            Sql_Command.Connection = cnPR
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = Sql_Qry
            ' The company id is the only parameter; Where_ supplies none of its own.
            Sql_Command.Parameters.AddWithValue("@" & GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            da.SelectCommand = Sql_Command
            da.Fill(ds)
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Sql_Command.Dispose()
            da.Dispose()
            If cnPR.State = ConnectionState.Open Then cnPR.Close()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns True only when no other row of the current company has this name in its given,
    ''' Farsi-converted or Arabic-converted form. RowID_ excludes one row, so an edited row is not
    ''' counted against itself: if row 5 holds the name, checking with RowID_ 5 gives count 0 and
    ''' True, while RowID_ 7 gives count 1 and False. A failed query also returns False, the same as
    ''' a duplicate.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim RetBoln As Boolean = False
        Dim cnAcc As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim Sql_Qry As String = ""
            Sql_Qry &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Qry &= "SELECT COUNT(*) " & vbCrLf
            Sql_Qry &= "FROM PR_InvoiceDecreaseType A" & vbCrLf
            Sql_Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql_Qry &= "AND ((A.RowName = @RowName)" & vbCrLf
            Sql_Qry &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Sql_Qry &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Sql_Qry &= "AND (A.RowID <> @RowID)" & vbCrLf
            Sql_Qry &= "" & vbCrLf
            cnAcc.Open()
            Sql_Command.Connection = cnAcc
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = Sql_Qry
            With Sql_Command
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                ' The converted forms let a name typed with Arabic or Farsi letter variants still
                ' match an existing name.
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' GetNumericValue is given 0D as its fallback for the COUNT result before it is
            ' compared with zero.
            If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Sql_Command.ExecuteScalar, 0D)) = 0 Then
                RetBoln = True
            Else
                RetBoln = False
            End If
        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Sql_Command = Nothing
            ' The connection is closed only when it was opened, since Open can fail.
            If cnAcc.State = ConnectionState.Open Then cnAcc.Close()
        End Try
        Return RetBoln
    End Function
End Class
End Namespace
