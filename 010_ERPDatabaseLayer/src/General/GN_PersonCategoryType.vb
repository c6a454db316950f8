Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary

Namespace General
''' <summary>
''' Data access for the GN_PersonCategoryType table. The write methods (Insert_, Update_, Delete_)
''' run on the Connection and Transaction set on the instance. Every reader opens its own connection
''' from CnString. The write methods and the scalar lookups never throw: they record the failure in
''' Err_ and return False, an empty string or -1. The three DataTable readers record the failure and
''' then rethrow it.
''' </summary>
Public Class GN_PersonCategoryType
    ''' <summary>
    ''' Binds the instance to the caller's connection and transaction so that writes join the
    ''' caller's unit of work. The caller keeps ownership and must open the connection before
    ''' calling a write method, since ADO.NET will not execute a command on a closed connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, _
                   ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. Both must be assigned before Insert_, Update_
    ''' or Delete_ is used; the read methods never touch them.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Prefix stored in Err_.ErrRutine, so a failure in Insert_ is recorded as this full class path
    ''' followed by "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_PersonCategoryType."

    ''' <summary>
    ''' Table and column names used to build every command here. Callers can also use them to read
    ''' columns from the returned DataTables.
    ''' </summary>
    Public Const TableName_ As String = "GN_PersonCategoryType"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Fix_PersonType_ID As String = "GN_Fix_PersonType_ID"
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

    ''' <summary>
    ''' Used only by the three write methods. Every reader declares a local Connection_ that shadows
    ''' this field.
    ''' </summary>
    Private Transaction_ As SqlTransaction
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
    ''' Adds one row for the current company and user. The company, the inserting user, the date and
    ''' the time come from the session and library helpers, not from the arguments. Columns not
    ''' listed below, such as IsActive and the update columns, get no value from this command.
    ''' </summary>
    Public Function Insert_(ByVal GN_Fix_PersonType_ID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        ' The default is False, so any caught exception makes the call return False.
        Insert_ = False

        Dim Sql_Command As New SqlClient.SqlCommand
        Try

            ' CInt fails for a non-numeric or out-of-range session RowID; that failure is caught
            ' below and the call returns False.
            Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ = WelmeviaLibrary.Common.Common.MyFormatTime

            ' ColumnName and ColumnValue are parallel arrays: the value at index i goes into the
            ' column at index i. For example, index 1 pairs GN_Fix_PersonType_ID with
            ' GN_Fix_PersonType_ID_. Reordering one array without the other writes values into the
            ' wrong columns.
            Dim ColumnName() As Object = {GN_Company_ID, _
                                          GN_Fix_PersonType_ID, _
                                          RowName, _
                                          RowDesc, _
                                          UniqueIdentifierValue, _
                                          InsertedBy, _
                                          FDateInsert, _
                                          FTimeInsert}
            Dim ColumnValue() As Object = {GN_Company_ID_, _
                                           GN_Fix_PersonType_ID_, _
                                           RowName_, _
                                           RowDesc_, _
                                           UniqueIdentifierValue_, _
                                           InsertedBy_, _
                                           FDateInsert_, _
                                           FTimeInsert_}

            ' The builder returns the command that actually runs; the Finally block disposes this
            ' returned command.
            Sql_Command = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnName, ColumnValue)

            ' Taking Connection and Transaction from the properties makes the insert part of the
            ' caller's transaction. ADO.NET rejects the command if a transaction is pending on the
            ' connection but Transaction is not set to it.
            Sql_Command.Connection = Connection
            Sql_Command.Transaction = Transaction
            ' 300 seconds. The readers below use 2000.
            Sql_Command.CommandTimeout = 300

            Sql_Command.ExecuteNonQuery()
            Insert_ = True
        Catch sql_ex As SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            ' For other exceptions, the details come from the VB Err object rather than from ex.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Sql_Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes the name, description and active flag of the row with RowID_, and stamps the
    ''' updating user, date and time. The filter is on RowID alone, with no company condition.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean
        ' The default is False, so a caught exception returns False.
        Update_ = False

        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are marker-prefixed text holding the SQL expressions GETDATE() and
            ' RowUpdateVersion + 1, not .NET values. For example, RowUpdateVersion_ becomes
            ' "<<Sql_Keyword>> (RowUpdateVersion + 1) ".
            Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            ' The same parallel-array rule as in Insert_ holds for these eight name/value pairs.
            Dim ColumnName() As Object = {RowName, _
                                          IsActive, _
                                          RowDesc, _
                                          UpdatedBy, _
                                          FDateUpdate, _
                                          FTimeUpdate, _
                                          UpdateServerDateTime, _
                                          RowUpdateVersion}
            Dim ColumnValue() As Object = {RowName_, _
                                           IsActive_, _
                                           RowDesc_, _
                                           UpdatedBy_, _
                                           FDateUpdate_, _
                                           FTimeUpdate_, _
                                           UpdateServerDateTime_, _
                                           RowUpdateVersion_}
            ' The filter text "(RowID = @RowID)" holds a placeholder. Its value is supplied after
            ' the command is built.
            Sql_Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnName, ColumnValue, "(" & RowID & " = @" & RowID & ")")

            Sql_Command.Connection = Connection
            Sql_Command.Transaction = Transaction
            Sql_Command.CommandTimeout = 300

            ' The name must match the placeholder in the filter exactly. AddWithValue infers
            ' bigint from the Long argument.
            Sql_Command.Parameters.AddWithValue("@" & RowID, RowID_)

            ' A RowID that matches no row is not an error here: the affected-row count is ignored
            ' and the method still returns True.
            Sql_Command.ExecuteNonQuery()

            Update_ = True
        Catch sql_ex As SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Sql_Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a delete from one name/value pair, RowID and RowID_, and runs it in the caller's
    ''' transaction. The affected-row count is ignored, so True means the command ran, not that a
    ''' row was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        ' The builder returns a new command below, which the Finally block disposes.
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim ColumnName() As Object = {RowID}
            Dim ColumnValue() As Object = {RowID_}
            Sql_Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnName, ColumnValue)

            Sql_Command.Connection = Connection
            Sql_Command.Transaction = Transaction
            Sql_Command.CommandTimeout = 300
            Sql_Command.ExecuteNonQuery()
            Delete_ = True
        Catch sql_ex As SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Sql_Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the row with RowID_ on a fresh connection from CnString, outside any transaction the
    ''' caller holds on Connection.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Ds As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        ' This local Connection_ shadows the instance field, so this method never uses the
        ' connection set through the constructor.
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Connection_.Open()
            Sql_Command = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "" & RowID & " = @" & RowID & "")
            Sql_Command.Connection = Connection_
            ' 2000 seconds, much longer than the 300 used by the write methods.
            Sql_Command.CommandTimeout = 2000
            Sql_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            DA.SelectCommand = Sql_Command
            DA.Fill(Ds)
        Catch sql_ex As SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike the write methods, this rethrows after recording, so callers see the
            ' exception.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Sql_Command.Dispose()
            DA.Dispose()
            ' Closes only if Open succeeded. A failed Open leaves the connection closed and skips
            ' this step.
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        ' Reached only on success, because both catch blocks rethrow.
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the current company's rows for one fixed person type, with the display names of that
    ''' type and of the inserting and updating users. Where_ is inserted as-is after WHERE (1=1), so
    ''' it must begin with AND or OR and may use any output column. Example: " AND (InsertedBy_N IS
    ''' NULL)". An empty Where_ adds no filter.
    ''' </summary>
    Public Function Select_All(ByVal GN_Fix_PersonType_ID_ As Long, ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Sql_Command As New SqlClient.SqlCommand

        Try
            Dim IsActive__ As String = ""

            ' NoMatter, or any value outside the three cases, leaves IsActive__ empty, so rows are
            ' not filtered by their active flag.
            Select Case IsActive_
                Case Enums.IsActive.NoMatter
                    IsActive__ = ""
                Case Enums.IsActive.Active
                    IsActive__ = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    IsActive__ = "and (A.IsActive=0)"
            End Select

            Dim Str_SelectA As String = ""
            Str_SelectA &= "SELECT A.*" & vbCrLf
            ' The LEFT JOINs keep rows whose referenced type or user is missing; those rows get
            ' NULL in the matching _N column.
            Str_SelectA &= ",FPT.RowName AS GN_Fix_PersonType_ID_N" & vbCrLf
            Str_SelectA &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_SelectA &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Str_SelectA &= "FROM GN_PersonCategoryType A " & vbCrLf
            Str_SelectA &= "LEFT JOIN GN_Fix_PersonType FPT ON A.GN_Fix_PersonType_ID = FPT.RowID" & vbCrLf
            Str_SelectA &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_SelectA &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The company comes from the session through @GN_Company_ID, so a caller cannot read
            ' another company's rows here.
            Str_SelectA &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_SelectA &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf
            ' The lowercase "and" fragment is appended after the last inner condition.
            Str_SelectA = Str_SelectA & IsActive__ & vbCrLf

            Dim Str_Select As String = ""
            ' Applies to this batch: rows not yet committed by other sessions may be returned, and
            ' the read does not wait on their locks.
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as the derived table Q lets Where_ filter on computed
            ' aliases such as UpdatedBy_N. The inner WHERE cannot reference those aliases.
            Str_Select &= "(" & Str_SelectA & ")Q" & vbCrLf
            Str_Select &= "WHERE (1=1) " & vbCrLf
            Str_Select = Str_Select & Where_ & vbCrLf
            Str_Select &= vbCrLf

            Connection_.Open()
            Sql_Command.Connection = Connection_
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text

            Sql_Command.CommandText = Str_Select
            With Sql_Command
                ' The session company RowID is passed as is, without the CInt conversion used in
                ' Insert_.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
            End With

            DA.SelectCommand = Sql_Command
            DA.Fill(Ds)
        Catch sql_ex As SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Sql_Command.Dispose()
            DA.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Counts rows in the same company and fixed person type whose RowName equals RowName_, its
    ''' GetFarsi form or its GetArabic form, leaving out the row with RowID_. Returns True only when
    ''' that count is 0. Example: when renaming row 7, row 7 itself is left out, so keeping its own
    ''' name still counts as unique. To check a new row, pass a RowID that no stored row uses.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal GN_Fix_PersonType_ID_ As Long, ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        ' Stays False on any caught error, so a failed check reads as "not unique".
        IsUnique_RowName = False
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT COUNT(*) " & vbCrLf
            Str_Select &= "FROM GN_PersonCategoryType A" & vbCrLf
            Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf
            ' The parentheses group the three name alternatives. Without them, AND binds tighter
            ' than OR, and the company, type and RowID conditions would apply to only one
            ' alternative.
            Str_Select &= "AND ((A.RowName = @RowName)" & vbCrLf
            Str_Select &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Str_Select &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Str_Select &= "AND (A.RowID <> @RowID)" & vbCrLf
            Str_Select &= "" & vbCrLf
            Connection_.Open()
            Sql_Command.Connection = Connection_
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = Str_Select
            With Sql_Command
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
            End With
            ' COUNT(*) without GROUP BY always returns exactly one row, so Obj holds the count
            ' even when nothing matches.
            Dim Obj As Object = Sql_Command.ExecuteScalar
            Dim C As Int64 = CLng(WelmeviaValidation.Validating.GetNumericValue(Obj, 0))
            If C = 0 Then
                IsUnique_RowName = True
            Else
                IsUnique_RowName = False
            End If
        Catch sql_ex As SqlClient.SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Sql_Command = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the RowName of the row with RowID_, with no company condition. When no row matches,
    ''' ExecuteScalar returns Nothing, which goes to GetStringValue with the fallback "". A caught
    ''' error also leaves "".
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Get_RowName = ""
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT RowName " & vbCrLf
            Str_Select &= "FROM GN_PersonCategoryType A" & vbCrLf
            Str_Select &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select &= "" & vbCrLf
            Connection_.Open()
            Sql_Command.Connection = Connection_
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = Str_Select
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)

            Dim Obj As Object = Sql_Command.ExecuteScalar
            Get_RowName = WelmeviaValidation.Validating.GetStringValue(Obj, "")
        Catch sql_ex As SqlClient.SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Finally
            Sql_Command = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the fixed person type id stored on the row. The method returns -1 if an error is
    ''' caught, and passes -1 as the fallback to GetNumericValue.
    ''' </summary>
    Public Function Get_GN_Fix_PersonType_ID(ByVal RowID_ As Long) As Integer
        Get_GN_Fix_PersonType_ID = -1
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT GN_Fix_PersonType_ID " & vbCrLf
            Str_Select &= "FROM GN_PersonCategoryType A" & vbCrLf
            Str_Select &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select &= "" & vbCrLf
            Connection_.Open()
            Sql_Command.Connection = Connection_
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = Str_Select
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)

            Dim Obj As Object = Sql_Command.ExecuteScalar
            Get_GN_Fix_PersonType_ID = CInt(WelmeviaValidation.Validating.GetNumericValue(Obj, -1))
        Catch sql_ex As SqlClient.SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_GN_Fix_PersonType_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_GN_Fix_PersonType_ID"
            End With
        Finally
            Sql_Command = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the display name of the row's fixed person type. A missing row, or a missing type
    ''' under the LEFT JOIN, gives Nothing or DBNull to GetStringValue, with the fallback "".
    ''' </summary>
    Public Function Get_GN_Fix_PersonType_ID_N(ByVal RowID_ As Long) As String
        Get_GN_Fix_PersonType_ID_N = ""
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT FPT.RowName " & vbCrLf
            Str_Select &= "FROM GN_PersonCategoryType A" & vbCrLf
            Str_Select &= "LEFT JOIN GN_Fix_PersonType FPT ON A.GN_Fix_PersonType_ID = FPT.RowID" & vbCrLf
            Str_Select &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select &= "" & vbCrLf
            Connection_.Open()
            Sql_Command.Connection = Connection_
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = Str_Select
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)

            Dim Obj As Object = Sql_Command.ExecuteScalar
            Get_GN_Fix_PersonType_ID_N = WelmeviaValidation.Validating.GetStringValue(Obj, "")
        Catch sql_ex As SqlClient.SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_GN_Fix_PersonType_ID_N"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_GN_Fix_PersonType_ID_N"
            End With
        Finally
            Sql_Command = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the same company, type, active-flag and Where_ query as Select_All. It omits the
    ''' fixed-type name and adds three constant columns. Where_ follows the same rule: leading AND
    ''' or OR, and any output column of Q may be used.
    ''' </summary>
    Public Function Select_For_GN_PFPT_PC(ByVal GN_Fix_PersonType_ID_ As Long, ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(CnString)
        Dim Sql_Command As New SqlClient.SqlCommand

        Try
            Dim IsActive__ As String = ""

            Select Case IsActive_
                Case Enums.IsActive.NoMatter
                    IsActive__ = ""
                Case Enums.IsActive.Active
                    IsActive__ = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    IsActive__ = "and (A.IsActive=0)"
            End Select

            Dim Str_SelectA As String = ""
            Str_SelectA &= "SELECT A.*" & vbCrLf
            ' Every row carries GN_PersonCategory_ID = -1 and empty GN_PersonCategory_ID_C and
            ' GN_PersonCategory_ID_N, so these columns always exist in the result with the same
            ' values.
            Str_SelectA &= ",-1 AS GN_PersonCategory_ID" & vbCrLf
            Str_SelectA &= ",'' AS GN_PersonCategory_ID_C" & vbCrLf
            Str_SelectA &= ",'' AS GN_PersonCategory_ID_N" & vbCrLf
            Str_SelectA &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_SelectA &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Str_SelectA &= "FROM GN_PersonCategoryType A " & vbCrLf
            Str_SelectA &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_SelectA &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Str_SelectA &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_SelectA &= "AND (A.GN_Fix_PersonType_ID = @GN_Fix_PersonType_ID)" & vbCrLf
            Str_SelectA = Str_SelectA & IsActive__ & vbCrLf

            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT * FROM " & vbCrLf
            ' As in Select_All, wrapping the query in Q lets Where_ filter on aliases such as
            ' InsertedBy_N.
            Str_Select &= "(" & Str_SelectA & ")Q" & vbCrLf
            Str_Select &= "WHERE (1=1) " & vbCrLf
            Str_Select = Str_Select & Where_ & vbCrLf
            Str_Select &= vbCrLf

            Connection_.Open()
            Sql_Command.Connection = Connection_
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text

            Sql_Command.CommandText = Str_Select
            With Sql_Command
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_PersonType_ID", GN_Fix_PersonType_ID_)
            End With

            DA.SelectCommand = Sql_Command
            DA.Fill(Ds)
        Catch sql_ex As SqlException
            With Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_GN_PFPT_PC"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_GN_PFPT_PC"
            End With
            Throw
        Finally
            Sql_Command.Dispose()
            DA.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        ' Reached only on success, because both catch blocks rethrow.
        Return Ds.Tables(0)
    End Function
End Class
End Namespace
