Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common.PublicVariables.Err_
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports System.String
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary

Namespace QuameFen
''' <summary>
''' Data access for rows of SK_CertificatePatternTablesValues, each holding one cell value tied to a
''' pattern-table column by SK_CertificatePatternTablesColumns_ID, with a RowOrder and a
''' ColumnIndex. The insert, update and delete methods run on the Connection and Transaction the
''' caller supplies, so they commit or roll back with the caller's other work. The select and lookup
''' methods instead open a new connection from CnString each call, so they are not part of that
''' transaction. Every method scopes by the current company except Delete_ and Update_ColumnValue,
''' which match on RowID alone. Failures are recorded in Err_. Write and scalar methods then return
''' False or -1, while the DataTable selects rethrow.
''' </summary>
Public Class SK_CertificatePatternTablesValues


    ''' <summary>
    ''' Prefix for the Err_.ErrRutine value, so a logged error names this class and the failing
    ''' method.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificatePatternTablesValues."

    Public Const TableName_ As String = "SK_CertificatePatternTablesValues"

    ''' <summary>
    ''' These constants feed the SQL builders as column names. The hand-written SQL in
    ''' Delete_By_SK_CertificatePatternTables_ID, Select_All, Get_RowID, Get_Count and
    ''' Get_MAX_RowOrder spells the same names literally, so a column rename must be made in both
    ''' places.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SK_CertificatePatternTablesColumns_ID As String = "SK_CertificatePatternTablesColumns_ID"
    Public Const RowOrder As String = "RowOrder"
    Public Const ColumnIndex As String = "ColumnIndex"
    Public Const ColumnValue As String = "ColumnValue"
    Public Const IsMerged As String = "IsMerged"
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
    ''' Shared by Insert_, Update_ColumnValue and the two delete methods. It stays Nothing after the
    ''' parameterless constructor, so those methods need it and Connection_ set first.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' If this is Nothing or closed when a write method runs, ExecuteNonQuery throws
    ''' InvalidOperationException. The general catch records it and the method returns False.
    ''' </summary>
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' The transaction must belong to the given connection, or SqlClient rejects the command when
    ''' it executes.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Returns True once the INSERT runs without an exception. It does not check the affected
    ''' count.
    ''' </summary>
    Public Function Insert_(ByVal SK_CertificatePatternTablesColumns_ID_ As Int64 _
                           , ByVal RowOrder_ As Integer _
                           , ByVal ColumnIndex_ As Integer _
                           , ByVal ColumnValue_ As String _
                           , ByVal IsMerged_ As Boolean _
                           , ByVal RowDesc_ As String _
                           , ByVal UniqueIdentifierValue_ As String _
                           ) As Boolean

        Dim Result_ As Boolean = False

        Dim Cmd As New SqlCommand

        Try
            ' The company, user, Farsi date and time come from shared program state rather than
            ' parameters, so every inserted row is stamped with the current session's values.
            Dim CurrentCompanyRowID_ As Integer = CurrentCompanyInfo_.RowID
            Dim CurrentUserID As Integer = CurrentUserInfo_.RowID
            Dim CurrentDate_ As String = strFarsiDate
            Dim CurrentTime_ As String = Common.MyFormatTime()

            ' FieldNames and FieldValues are paired by position. For example, the fifth name,
            ' ColumnValue, takes the fifth value, ColumnValue_. Adding or moving a column in one
            ' array without the other shifts every value after it into the wrong column.
            Dim FieldNames = New Object() {GN_Company_ID, SK_CertificatePatternTablesColumns_ID, RowOrder, ColumnIndex, ColumnValue, IsMerged, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim FieldValues = New Object() {CurrentCompanyRowID_, SK_CertificatePatternTablesColumns_ID_, RowOrder_, ColumnIndex_, ColumnValue_, IsMerged_, RowDesc_, CurrentUserID, CurrentDate_, CurrentTime_, UniqueIdentifierValue_}

            ' Cmd is replaced by the builder's command. The Finally block disposes whichever
            ' command Cmd refers to at that point.
            Cmd = Build_Insert_Command(TableName_, FieldNames, FieldValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            Result_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try

        Return Result_
    End Function


    ''' <summary>
    ''' Changes only ColumnValue and the update audit columns of the row whose RowID matches, with
    ''' no company filter.
    ''' </summary>
    Public Function Update_ColumnValue(ByVal RowID_ As Int64 _
                          , ByVal ColumnValue_ As String _
                          ) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            Dim CurrentUserID As Integer = CurrentUserInfo_.RowID
            Dim CurrentDate_ As String = strFarsiDate
            Dim CurrentTime_ As String = Common.MyFormatTime()
            ' The server time and version bump are handed to Build_Update_Command as expression
            ' strings with the <<Sql_Keyword>> prefix (GETDATE(), RowUpdateVersion + 1) rather
            ' than as client-computed values. How the prefix becomes SQL is up to that builder.
            Dim sqlGetDATE As String = "<<Sql_Keyword>> GETDATE() "
            Dim SqlRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldNames = New Object() {ColumnValue, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim FieldValues = New Object() {ColumnValue_, CurrentUserID, CurrentDate_, CurrentTime_, sqlGetDATE, SqlRowUpdateVersion}

            ' The WHERE clause references @RowID, which the builder does not supply. It must be
            ' added to Cmd before the command executes.
            Cmd = Build_Update_Command(TableName_, FieldNames, FieldValues, "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' A RowID that matches nothing affects 0 rows and returns False without setting Err_.
            ' A False result therefore does not always come with an error description.
            If Cmd.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_ColumnValue"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_ColumnValue"
        Finally
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Deletes by RowID only, through Build_Delete_Command with a single name/value pair. Returns
    ''' True only when at least one row was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            Dim FieldNames = New Object() {RowID}
            Dim FieldValues = New Object() {RowID_}

            Cmd = Build_Delete_Command(TableName_, FieldNames, FieldValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            If Cmd.ExecuteNonQuery > 0 Then
                Result_ = True
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try

        Return Result_
    End Function
    ''' <summary>
    ''' Deletes every value row, for the current company, whose column belongs to the given pattern
    ''' table. The subquery collects that table's column RowIDs from
    ''' SK_CertificatePatternTablesColumns.
    ''' </summary>
    Public Function Delete_By_SK_CertificatePatternTables_ID(ByVal SK_CertificatePatternTables_ID_ As Int64) As Boolean
        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            Dim SqlStr As String = ""

            SqlStr &= "DELETE SK_CertificatePatternTablesValues " & vbNewLine
            SqlStr &= "WHERE (GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr &= "AND (SK_CertificatePatternTablesColumns_ID IN (SELECT CPTC.RowID FROM SK_CertificatePatternTablesColumns CPTC WHERE CPTC.SK_CertificatePatternTables_ID = @SK_CertificatePatternTables_ID) )" & vbNewLine
            SqlStr &= "" & vbNewLine

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' Allows up to 300 seconds, since one call can remove all values of a whole table.
            Cmd.CommandTimeout = 300
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
            End With

            Cmd.ExecuteNonQuery()

            ' Set once the statement runs, even if it deleted nothing. A table with no values
            ' still returns True.
            Result_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_By_SK_CertificatePatternTables_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_By_SK_CertificatePatternTables_ID"
        Finally
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Uses its own connection, so it does not see uncommitted writes made through Transaction_.
    ''' Exceptions are rethrown after Err_ is filled, so the final Return is reached only on
    ''' success.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim DS As New DataSet
        Dim Adapter As New SqlDataAdapter
        Dim DbConnection As New SqlConnection(CnString)
        Dim Command As New SqlCommand

        Try
            DbConnection.Open()

            Command = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command.Connection = DbConnection
            Command.Parameters.AddWithValue("@RowID", RowID_)

            Adapter.SelectCommand = Command
            ' Filling an empty DataSet creates one table even when no row matches, so DS.Tables(0)
            ' exists and has zero rows for an unknown RowID.
            Adapter.Fill(DS)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Command.Dispose()
            Adapter.Dispose()
            ' Closes the connection on both success and failure, because each call opens its own.
            If DbConnection.State = ConnectionState.Open Then
                DbConnection.Close()
            End If
        End Try

        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the value rows of one pattern table, with ColumnOrder and the inserter and updater
    ''' names added. Where_ is appended after WHERE (1=1) on the outer query, so it must start with
    ''' AND or OR, or be empty for no extra filter.
    ''' </summary>
    Public Function Select_All(ByVal SK_CertificatePatternTables_ID_ As Int64, ByVal Where_ As String) As DataTable

        Dim DS As New DataSet
        Dim Adapter As New SqlDataAdapter
        Dim DbConnection As New SqlConnection(CnString)
        Dim Command As New SqlCommand

        Try

            Dim SqlStr_ As String = ""

            SqlStr_ &= "SELECT A.*" & vbNewLine
            SqlStr_ &= ",CPTC.ColumnOrder" & vbNewLine
            SqlStr_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SqlStr_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SqlStr_ &= "FROM SK_CertificatePatternTablesValues A " & vbNewLine
            ' The inner query uses LEFT JOINs, but the WHERE test on
            ' CPTC.SK_CertificatePatternTables_ID fails when CPTC is NULL. A value row whose
            ' column row is missing is therefore left out, as with an inner join.
            SqlStr_ &= "LEFT JOIN SK_CertificatePatternTablesColumns CPTC ON A.SK_CertificatePatternTablesColumns_ID = CPTC.RowID" & vbNewLine
            SqlStr_ &= "LEFT JOIN SK_CertificatePatternTables CPT ON CPTC.SK_CertificatePatternTables_ID = CPT.RowID" & vbNewLine
            SqlStr_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlStr_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr_ &= "AND (CPTC.SK_CertificatePatternTables_ID = @SK_CertificatePatternTables_ID)" & vbNewLine
            SqlStr_ &= "" & vbNewLine

            Dim SqlStr As String = ""

            ' READ UNCOMMITTED applies to this new connection's batch, so the select may return
            ' rows from transactions that have not yet committed.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT * FROM " & vbNewLine
            ' Wrapping the query as derived table Q lets Where_ filter on computed columns such as
            ' ColumnOrder or InsertedBy_N, not only on table columns.
            SqlStr &= "(" & SqlStr_ & ")Q" & vbNewLine
            SqlStr &= "WHERE (1=1) " & vbNewLine
            SqlStr &= Where_ & vbNewLine
            SqlStr &= "" & vbNewLine

            DbConnection.Open()
            Command.Connection = DbConnection
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
            End With

            Adapter.SelectCommand = Command
            Adapter.Fill(DS)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Command.Dispose()
            Adapter.Dispose()
            If DbConnection.State = ConnectionState.Open Then
                DbConnection.Close()
            End If
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Looks up the RowID of the value at a given column and RowOrder for the current company. It
    ''' returns -1 when nothing matches or when the query fails; only a failure also sets Err_.
    ''' </summary>
    Public Function Get_RowID(ByVal SK_CertificatePatternTablesColumns_ID_ As Int64, ByVal RowOrder_ As Integer) As Int64
        Dim Result_ As Int64 = -1

        Dim DbConnection As New SqlConnection(CnString)
        Dim Command As New SqlCommand
        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT A.RowID" & vbNewLine
            SqlStr &= "FROM SK_CertificatePatternTablesValues A" & vbNewLine
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr &= "AND (A.SK_CertificatePatternTablesColumns_ID = @SK_CertificatePatternTablesColumns_ID)" & vbNewLine
            SqlStr &= "AND (A.RowOrder = @RowOrder)" & vbNewLine
            SqlStr &= "" & vbNewLine

            DbConnection.Open()

            Command.Connection = DbConnection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTablesColumns_ID", SK_CertificatePatternTablesColumns_ID_)
                .Parameters.AddWithValue("@RowOrder", RowOrder_)
            End With

            ' ExecuteScalar reads the first row's RowID and ignores any further matches. A missing
            ' row yields Nothing, and -1 is passed to GetNumericValue as the fallback for that
            ' case.
            Result_ = Convert.ToInt64(GetNumericValue(Command.ExecuteScalar(), -1))
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            Command = Nothing
            If DbConnection.State = ConnectionState.Open Then
                DbConnection.Close()
            End If
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' COUNT(*) returns 0 when the table has no values, so -1 here means the query failed and Err_
    ''' describes why.
    ''' </summary>
    Public Function Get_Count(ByVal SK_CertificatePatternTables_ID_ As Int64) As Int32
        Dim Result_ As Int32 = -1

        Dim DbConnection As New SqlConnection(CnString)
        Dim Command As New SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT COUNT(*)" & vbNewLine
            SqlStr &= "FROM SK_CertificatePatternTablesValues A" & vbNewLine
            ' As in Select_All, the WHERE test on CPTC makes this LEFT JOIN count only values
            ' whose column row exists.
            SqlStr &= "LEFT JOIN SK_CertificatePatternTablesColumns CPTC ON A.SK_CertificatePatternTablesColumns_ID = CPTC.RowID" & vbNewLine
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr &= "AND (CPTC.SK_CertificatePatternTables_ID = @SK_CertificatePatternTables_ID)" & vbNewLine
            SqlStr &= "" & vbNewLine

            DbConnection.Open()

            Command.Connection = DbConnection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
            End With

            Result_ = Convert.ToInt32(GetNumericValue(Command.ExecuteScalar(), -1))
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Count"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Count"
        Finally
            Command = Nothing
            If DbConnection.State = ConnectionState.Open Then
                DbConnection.Close()
            End If
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' For example, values with RowOrder 0, 1 and 2 return 2. A table with no values returns -1
    ''' through ISNULL, the same number a failed query leaves, but only the failure sets Err_.
    ''' </summary>
    Public Function Get_MAX_RowOrder(ByVal SK_CertificatePatternTables_ID_ As Int64) As Int32
        Dim Result_ As Int32 = -1

        Dim DbConnection As New SqlConnection(CnString)
        Dim Command As New SqlCommand

        Try

            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT ISNULL(MAX(A.RowOrder),-1)" & vbNewLine
            SqlStr &= "FROM SK_CertificatePatternTablesValues A" & vbNewLine
            SqlStr &= "LEFT JOIN SK_CertificatePatternTablesColumns CPTC ON A.SK_CertificatePatternTablesColumns_ID = CPTC.RowID" & vbNewLine
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr &= "AND (CPTC.SK_CertificatePatternTables_ID = @SK_CertificatePatternTables_ID)" & vbNewLine
            SqlStr &= "" & vbNewLine

            DbConnection.Open()

            Command.Connection = DbConnection
            Command.CommandTimeout = 2000
            Command.CommandType = CommandType.Text
            Command.CommandText = SqlStr

            With Command
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
            End With

            Result_ = Convert.ToInt32(GetNumericValue(Command.ExecuteScalar(), -1))
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowOrder"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowOrder"
        Finally
            Command = Nothing
            If DbConnection.State = ConnectionState.Open Then
                DbConnection.Close()
            End If
        End Try
        Return Result_
    End Function


    ''' <summary>
    ''' Only checks that the row still exists. ClearErr runs first so an old error is not shown in
    ''' place of this check's result.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        Err_.ClearErr()

        ' Select_By_RowID rethrows database errors, so a connection failure escapes from CanEdit
        ' as an exception instead of returning False.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Result_ = True
        End If

        ' The message is shown only when the check fails and the caller asks for it. Otherwise the
        ' caller reads Err_.ErrDesc itself.
        If Result_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()

        Return Result_
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific message. A database failure during
    ''' the lookup propagates as an exception.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Result_ = True
        End If

        ' With IsShowErrMsg_ False, the caller still receives False and can read the not-found
        ' description from Err_.
        If Result_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()

        Return Result_
    End Function

End Class
End Namespace
