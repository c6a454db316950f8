Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Treasury
#Region "TR_BankTransactionType"
''' <summary>
''' Data access for TR_BankTransactionType rows. It holds the table's column-name constants and
''' three write methods (Insert_, Update_, Delete_) that run on a caller-supplied connection and
''' transaction. Its read and check methods each open their own connection from
''' PublicVariables.CnString. Select_All, IsUnique_RowName and Get_RowID_By_FixRecordID filter by
''' the current company, while Select_By_RowID, Get_IsFixRecord, Update_ and Delete_ are given RowID
''' alone. Failures are recorded in PublicVariables.Err_ under ClassFullName_ plus the method name.
''' </summary>
Public Class TR_BankTransactionType
    ''' <summary>
    ''' Prefixed to the method name for Err_.ErrRutine, so ClassFullName_ &amp; "Insert_" gives
    ''' "ERP_DatabaseLayer.Treasury.TR_BankTransactionType.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_BankTransactionType."
    ''' <summary>
    ''' The methods below put these table and column-name constants into their Fields arrays
    ''' (Me.RowName and so on), so renaming a database column means changing a constant's value, not
    ''' its name.
    ''' </summary>
    Public Const TableName_ As String = "TR_BankTransactionType"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_Fix_BankTransactionType_ID As String = "TR_Fix_BankTransactionType_ID"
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
    Public Const IsFixRecord As String = "IsFixRecord"
    Public Const FixRecordID As String = "FixRecordID"

    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ use this and Connection_; the read methods open separate
    ''' connections and do not run inside this transaction.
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

    ''' <summary>
    ''' Must already be open when a write method runs, because this class never opens or closes it.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

#Region "New"
    ''' <summary>
    ''' Binds the write methods to the caller's connection and transaction, so several table writes
    ''' can commit or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, which is enough for the read and check
    ''' methods; the properties must be set before any write.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region
    '----------
    Public Function Insert_(ByVal TR_Fix_BankTransactionType_ID_ As Int32, _
                ByVal RowName_ As String, _
                ByVal RowDesc_ As String, _
                ByVal UniqueIdentifierValue_ As String _
    ) As Boolean

        ' Stays False on any failure. Exceptions are not rethrown, so the caller learns of an
        ' error only through False and PublicVariables.Err_.
        Dim Result As Boolean = False

        Dim Command As New SqlClient.SqlCommand
        Try
            ' The company and the author come from the session in PublicVariables, not from
            ' parameters, so the row is stamped with the logged-in company and user.
            Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields and Values are paired by index: Fields(i) is a column-name constant and
            ' Values(i) is its value. Me.RowName here is the text "RowName", not the RowName_
            ' argument. Adding a column means inserting into both arrays at the same position.
            Dim Fields() As Object = _
            {GN_Company_ID, _
             Me.TR_Fix_BankTransactionType_ID, _
             Me.RowName, _
             Me.RowDesc, _
             Me.UniqueIdentifierValue, _
             Me.InsertedBy, _
             Me.FDateInsert, _
             Me.FTimeInsert _
            }

            Dim Values() As Object = _
            {GN_Company_ID_, _
             TR_Fix_BankTransactionType_ID_, _
             RowName_, _
             RowDesc_, _
             UniqueIdentifierValue_, _
             InsertedBy_, _
             FDateInsert_, _
             FTimeInsert_ _
            }

            ' IsActive, IsFixRecord, FixRecordID and the update columns are not in the list, so
            ' the inserted row gets whatever the table itself supplies for them.
            Command = SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            ' ExecuteNonQuery returns the number of affected rows; a normal single-row insert
            ' returns 1, which gives True.
            If Command.ExecuteNonQuery() > 0 Then
                Result = True
            End If

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                ' Inside a Catch, the VB Err object reflects the caught exception, so ErrNumber
                ' reads as Err.Number, a slash, then the SqlException's ErrorCode.
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' The command is disposed on every path, but the connection is left open because it
            ' belongs to the caller.
            Command.Dispose()
        End Try

        Return Result
    End Function
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean _
    ) As Boolean

        Dim Result As Boolean = False

        Dim Command As New SqlClient.SqlCommand
        Try
            ' Only the update audit columns are refreshed; InsertedBy and the insert stamps are
            ' not in the field list and keep their stored values.
            Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL expression text marked with the <<Sql_Keyword>> prefix for
            ' SQL_Builder rather than client values. They express the server clock and the stored
            ' version plus one, so a row at version 4 becomes 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Fields() As Object = _
            {Me.RowName, _
             Me.IsActive, _
             Me.RowDesc, _
             Me.UpdatedBy, _
             Me.FDateUpdate, _
             Me.FTimeUpdate, _
             Me.UpdateServerDateTime, _
             Me.RowUpdateVersion _
            }

            Dim Values() As Object = _
            {RowName_, _
             IsActive_, _
             RowDesc_, _
             UpdatedBy_, _
             FDateUpdate_, _
             FTimeUpdate_, _
             UpdateServerDateTime_, _
             RowUpdateVersion_ _
            }

            ' The WHERE text names @RowID, and the matching parameter is added after the builder
            ' returns, so the two must stay in step. There is no company filter, so RowID_ alone
            ' picks the row.
            Command = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.Parameters.AddWithValue("@RowID", RowID_)

            ' If no row has RowID_, zero rows are affected and the result is False, without any
            ' error being recorded.
            If Command.ExecuteNonQuery() > 0 Then
                Result = True
            End If

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Command.Dispose()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ without checking IsFixRecord; CanDelete performs
    ''' that check separately.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Result As Boolean = False

        Dim Command As New SqlClient.SqlCommand
        Try
            ' The single field/value pair gives the builder the key to match on.
            Dim Fields() As Object = {Me.RowID}
            Dim Values() As Object = {RowID_}

            Command = SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            If Command.ExecuteNonQuery() > 0 Then
                Result = True
            End If

        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Command.Dispose()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Runs on its own new connection from PublicVariables.CnString, outside any Transaction_ held
    ''' by this object. Unlike the write methods, it rethrows after recording the error.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Dataset As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Connection.Open()

            ' The filter string uses @RowID, which the next line supplies as a parameter.
            Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command.Connection = Connection
            Command.Parameters.AddWithValue("@RowID", RowID_)

            Adapter.SelectCommand = Command
            Adapter.Fill(Dataset)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Because of the rethrow, callers such as CanEdit, CanDelete and
            ' Get_TR_Fix_BankTransactionType_ID receive the exception instead of an empty table.
            Throw
        Finally
            Command.Dispose()
            Adapter.Dispose()
            ' Open may have failed before this point, so Close is attempted only on an open
            ' connection.
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        ' Fill creates the result table even when no row matches, so a missing RowID yields a
        ' table with zero rows rather than an error.
        Return Dataset.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the current company's rows of one fixed transaction type, adds the inserting and
    ''' updating users' names, and can narrow the rows by IsActive and by caller-supplied SQL text.
    ''' </summary>
    Public Function Select_All(ByVal TR_Fix_BankTransactionType_ID_ As ERP_Common.Enums.TR_Fix_BankTransactionType, ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim Dataset As New DataSet
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim ConnectionString As String = PublicVariables.CnString
        Dim Connection As New SqlClient.SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim ActiveFilter As String = ""
            ' Maps the enum to an extra condition: All adds nothing, Active adds "and
            ' (A.IsActive=1)" and DeActive adds "and (A.IsActive=0)".
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : ActiveFilter = ""
                Case ERP_Common.Enums.IsActive.Active : ActiveFilter = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.DeActive : ActiveFilter = "and (A.IsActive=0)"
            End Select

            Dim SqlTemp As String = ""
            ' The LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no SC_UserInfo match; for
            ' those rows InsertedBy_N or UpdatedBy_N comes back as NULL.
            SqlTemp &= "SELECT A.*" & vbCrLf
            SqlTemp &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlTemp &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlTemp &= "FROM TR_BankTransactionType A " & vbCrLf
            SqlTemp &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlTemp &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every following condition start with AND, including an empty
            ' ActiveFilter.
            SqlTemp &= "WHERE (1=1)" & vbCrLf
            SqlTemp &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlTemp &= "AND (A.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            SqlTemp &= ActiveFilter & vbCrLf

            Dim SqlStr As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on rows locked by other
            ' writers, at the cost of possibly returning changes that are not yet committed.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ refer to the computed columns InsertedBy_N
            ' and UpdatedBy_N as well as to table columns.
            SqlStr &= "(" & SqlTemp & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as SQL text after WHERE (1=1), so it must be empty or begin with
            ' AND, for example "AND (RowName LIKE N'%cash%')".
            SqlStr &= Where_ & vbCrLf
            SqlStr &= "" & vbCrLf

            Connection.Open()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
            End With

            Adapter.SelectCommand = Command
            Adapter.Fill(Dataset)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Command.Dispose()
            Adapter.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        ' As in Select_By_RowID, no match returns a zero-row table, and errors never reach this
        ' line because they are rethrown.
        Return Dataset.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company and fixed type already uses the name.
    ''' The row with RowID_ is left out of the count, so a record being edited does not clash with
    ''' itself.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal TR_Fix_BankTransactionType_ID_ As Int32, ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
        Dim Result As Boolean = False

        Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM TR_BankTransactionType A" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr &= "AND (A.TR_Fix_BankTransactionType_ID = @TR_Fix_BankTransactionType_ID)" & vbCrLf
            ' A stored name counts as a clash if it equals RowName_ as given or either of the
            ' forms GetFarsi and GetArabic return for it.
            SqlStr &= "AND ((A.RowName = @RowName)" & vbCrLf
            SqlStr &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlStr &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Connection.Open()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TR_Fix_BankTransactionType_ID", TR_Fix_BankTransactionType_ID_)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' COUNT(*) always yields one row, and 0 means there is no clash. For example, two
                ' existing rows with the name give Count = 2 and a result of False.
                Dim Count As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, 0)
                If Count = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With
        Catch ex As SqlClient.SqlException
            ' Errors are not rethrown and Result stays False, so a failed check is treated as a
            ' duplicate name.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return Result
    End Function
    '---
    Public Function Get_TR_Fix_BankTransactionType_ID(ByVal RowID_ As Int64) As Int64
        ' Returns -1 when no row has RowID_. Database errors are not caught here and propagate out
        ' of Select_By_RowID.
        Dim Result As Int64 = -1

        Dim DT As DataTable = Select_By_RowID(RowID_)
        If DT.Rows.Count > 0 Then
            ' A NULL column also falls back to -1 through the default passed to GetNumericValue.
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT.Rows(0).Item(TR_Fix_BankTransactionType_ID), -1)
        End If

        Return Result
    End Function
    '---
    Public Function Get_RowID_By_FixRecordID(ByVal FixRecordID_ As String) As Int64
        ' Looks up the row by FixRecordID within the current company; -1 means there was no match
        ' or an error was recorded in Err_.
        Dim Result As Int64 = -1

        Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A.RowID " & vbCrLf
            SqlStr &= "FROM TR_BankTransactionType A" & vbCrLf
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr &= "AND (A.FixRecordID = @FixRecordID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Connection.Open()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FixRecordID", FixRecordID_)
                ' ExecuteScalar returns the first column of the first row, or Nothing when no row
                ' matches, and the -1 fallback covers that case. If several rows share the
                ' FixRecordID, the query has no ORDER BY, so which RowID comes back is not fixed.
                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, -1)
            End With
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_RowID_By_FixRecordID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_RowID_By_FixRecordID"
            End With
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Reads IsFixRecord by RowID alone, so a missing row or a NULL column gives the False
    ''' fallback.
    ''' </summary>
    Public Function Get_IsFixRecord(ByVal RowID_ As Int64) As Boolean
        Dim Result As Boolean = False

        Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlClient.SqlCommand
        Try
            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT IsFixRecord " & vbCrLf
            SqlStr &= "FROM TR_BankTransactionType A" & vbCrLf
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr &= "" & vbCrLf

            Connection.Open()

            Command.Connection = Connection
            ' CommandTimeout is measured in seconds, so this query may wait up to 2000 seconds
            ' before failing.
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr
            Command.Parameters.AddWithValue("@RowID", RowID_)
            Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(Command.ExecuteScalar, False)
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number & "/" & ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_IsFixRecord"
            End With
            ' On any error the record is reported as fixed, so CanEdit and CanDelete then refuse
            ' the change.
            Result = True
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_IsFixRecord"
            End With
            Result = True
        Finally
            Command = Nothing
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' The checks run in order: the row must exist, then it must not be a fixed record. The first
    ''' failure sets ErrDesc and skips the rest.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False
        With PublicVariables.Err_
            ' Clearing first keeps an earlier error from being shown or read as the outcome of
            ' this check.
            .ClearErr()

            ' Select_By_RowID rethrows database errors, so such a failure leaves CanEdit as an
            ' exception rather than as False.
            If Select_By_RowID(RowID_).Rows.Count <= 0 Then
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            ElseIf Get_IsFixRecord(RowID_) Then
                .ErrDesc = "این رکورد توسط سیستم تعریف شده است" & vbCrLf & vbCrLf & "امکان ویرایش وجود ندارد"
            Else
                Result = True
            End If

            ' The message is shown only when the check fails and the caller asked for it;
            ' otherwise the caller reads Err_ itself.
            If (Result = False) And IsShowErrMsg_ Then
                .MsgErr()
            End If
        End With

        Return Result
    End Function
    ''' <summary>
    ''' Runs the same two checks in the same order as CanEdit, with messages worded for deletion.
    ''' Delete_ does not call this method itself.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False
        With PublicVariables.Err_
            .ClearErr()

            If Select_By_RowID(RowID_).Rows.Count <= 0 Then
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            ElseIf Get_IsFixRecord(RowID_) Then
                .ErrDesc = "این رکورد توسط سیستم تعریف شده است" & vbCrLf & vbCrLf & "امکان حذف وجود ندارد"
            Else
                Result = True
            End If

            If (Result = False) And IsShowErrMsg_ Then
                .MsgErr()
            End If
        End With

        Return Result
    End Function

End Class
#End Region
End Namespace
