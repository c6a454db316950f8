' Reads and writes named settings in the GN_KeyValueSettings table, with one row per RowName
' holding a SettingValue string. Insert_, Update_ and Delete_ run on the Connection and
' Transaction given by the caller. Select_By_RowID, Get_RowID and Get_SettingValue each open their
' own connection from CnString instead. The Shared helpers wrap those readers with typed
' fallbacks, and Set_SettingValue opens its own connection and transaction, then inserts or
' updates depending on whether Get_RowID finds the name. Failures are recorded in the shared Err_
' object and reported as False, -1 or an empty string rather than thrown, except in
' Select_By_RowID, which rethrows.
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.Common
Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace General
Public Class GN_KeyValueSettings
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so each catch records the class and the method name where the
    ''' failure happened.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_KeyValueSettings."

    ''' <summary>
    ''' Table and column names used to build the column lists passed to the SQL_Builder methods;
    ''' they must match the database schema exactly.
    ''' </summary>
    Public Const TableName_ As String = "GN_KeyValueSettings"
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const SettingValue As String = "SettingValue"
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
    ''' Set through the constructor or the properties and used only by Insert_, Update_ and Delete_;
    ''' the caller owns this connection, must open it first, and must commit or roll back the
    ''' transaction itself.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Instances built this way have no connection, so only the methods that open their own
    ''' connection (Select_By_RowID, Get_RowID, Get_SettingValue, CanEdit and CanDelete) work on
    ''' them.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds a new setting row and returns True when at least one row was inserted. It stamps the
    ''' current user and the local date and time; RowID, the server time stamps and RowUpdateVersion
    ''' are not supplied here. Any exception is caught, logged in Err_ and turned into False.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal SettingValue_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim IsSaved As Boolean = False
        Dim SqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            'نمونه نحوه دریافت کد دستگاه یا شرکت و کاربر جاری
            Dim CurrentCompanyID As Integer = CurrentCompanyInfo_.RowID
            Dim CurrentUserID As Integer = CurrentUserInfo_.RowID


            Dim InsertDate_ As String = FarsiDate.strFarsiDate
            Dim InsertTime_ As String = MyFormatTime()

            ' Columns and values are paired by position, so both arrays must keep the same order
            ' and length.
            Dim ColumnsList_() As Object = {RowName, SettingValue, RowDesc, UniqueIdentifierValue, GN_KeyValueSettings.InsertedBy, GN_KeyValueSettings.FDateInsert, GN_KeyValueSettings.FTimeInsert}
            Dim ValuesList_() As Object = {RowName_, SettingValue_, RowDesc_, UniqueIdentifierValue_, CurrentUserID, InsertDate_, InsertTime_}

            SqlComm = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsList_, ValuesList_)
            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_

            ' Zero affected rows leaves IsSaved False without setting Err_.
            If (SqlComm.ExecuteNonQuery > 0) Then
                IsSaved = True
            End If

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            SqlComm.Dispose()
        End Try

        Return IsSaved
    End Function

    ''' <summary>
    ''' Changes only the value of the row with RowID_, and stamps the updating user and the local
    ''' date and time. Returns False when no row matches or when an error is logged in Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal SettingValue_ As String) As Boolean
        Dim IsUpdated As Boolean = False
        Dim SqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim CurrentUserID As Integer = CurrentUserInfo_.RowID
            Dim UpdateDate_ As String = FarsiDate.strFarsiDate
            Dim UpdateTime_ As String = MyFormatTime()
            ' These two values are SQL expressions, GETDATE() and RowUpdateVersion + 1, tagged
            ' with the <<Sql_Keyword>> prefix instead of plain data. The version is therefore
            ' computed on the server, for example 3 becomes 4 on each successful update.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnsList_() As Object = {SettingValue, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ValuesList_() As Object = {SettingValue_, CurrentUserID, UpdateDate_, UpdateTime_, UpdateServerDateTime_, RowUpdateVersion_}

            SqlComm = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsList_, ValuesList_, "(RowID = @RowID)")
            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_
            ' The WHERE clause given to the builder refers to @RowID, so this parameter must be
            ' added before the command executes.
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            If SqlComm.ExecuteNonQuery > 0 Then
                IsUpdated = True
            End If

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            SqlComm.Dispose()
        End Try

        Return IsUpdated
    End Function

    ''' <summary>
    ''' Removes the row whose RowID column equals RowID_; a missing row gives False and leaves Err_
    ''' untouched.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim result As Boolean = False
        Dim SqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim ColumnsList_() As Object = {RowID}
            Dim ValuesList_() As Object = {RowID_}
            SqlComm = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnsList_, ValuesList_)
            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_

            If (SqlComm.ExecuteNonQuery > 0) Then
                result = True
            End If

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            SqlComm.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Opens its own connection from CnString, ignoring Connection_ and Transaction_. It returns
    ''' the first table filled, which has no rows when the RowID is absent. Unlike the other
    ''' methods, it logs into Err_ and then rethrows, so callers such as CanEdit see the exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As DataSet = New DataSet
        Dim DA As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim MyCn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CnString)
        Dim SqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            MyCn.Open()

            SqlComm = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SqlComm.Connection = MyCn

            SqlComm.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = SqlComm
            DA.Fill(DS)

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            SqlComm.Dispose()
            DA.Dispose()
            ' Closing in Finally keeps the private connection from staying open when Fill throws.
            If (MyCn.State = ConnectionState.Open) Then MyCn.Close()
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Looks up the RowID for a setting name on a separate connection; -1 means not found or
    ''' failed. For example, an unknown name makes ExecuteScalar return Nothing, and GetNumericValue
    ''' then falls back to -1.
    ''' </summary>
    Public Function Get_RowID(ByVal RowName_ As String) As Long
        Dim result As Long = -1
        Dim MyCn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CnString)
        Dim SqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim strSql As String = ""
            ' Read uncommitted lets the lookup see rows that other transactions have not yet
            ' committed.
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT A.RowID " & vbCrLf
            strSql &= "FROM GN_KeyValueSettings A" & vbCrLf
            ' There is no ORDER BY, so if several rows share a name, ExecuteScalar returns the
            ' first column of whichever row comes first.
            strSql &= "WHERE (A.RowName = @RowName)" & vbCrLf
            strSql &= "" & vbCrLf

            MyCn.Open()
            SqlComm.Connection = MyCn
            ' CommandTimeout is in seconds.
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text
            SqlComm.CommandText = strSql

            SqlComm.Parameters.AddWithValue("@RowName", RowName_)
            result = Convert.ToInt64(GetNumericValue(SqlComm.ExecuteScalar, -1))

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            SqlComm = Nothing
            If (MyCn.State = ConnectionState.Open) Then MyCn.Close()
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Same lookup as Get_RowID but returns SettingValue. An unknown name, a NULL value or an error
    ''' all give an empty string, so callers cannot tell these cases apart by the result.
    ''' </summary>
    Public Function Get_SettingValue(ByVal RowName_ As String) As String
        Dim result As String = ""
        Dim MyCn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CnString)
        Dim SqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim strSql As String = ""
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT A.SettingValue " & vbCrLf
            strSql &= "FROM GN_KeyValueSettings A" & vbCrLf
            strSql &= "WHERE (A.RowName = @RowName)" & vbCrLf
            strSql &= "" & vbCrLf

            MyCn.Open()
            SqlComm.Connection = MyCn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text
            SqlComm.CommandText = strSql

            SqlComm.Parameters.AddWithValue("@RowName", RowName_)
            result = GetStringValue(SqlComm.ExecuteScalar, "")

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SettingValue"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SettingValue"
        Finally
            SqlComm = Nothing
            If (MyCn.State = ConnectionState.Open) Then MyCn.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' True only when Get_RowID returns something other than -1, so a failed lookup also reads as a
    ''' missing setting.
    ''' </summary>
    Public Shared Function IsSettingExist(ByVal RowName_ As String) As Boolean
        Dim Result As Boolean = False
        Dim KeyValueSettings As New GN_KeyValueSettings
        Dim RowID As Long = KeyValueSettings.Get_RowID(RowName_)
        If RowID <> -1 Then
            Result = True
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Each typed getter creates a throwaway instance, reads the value as a string and converts it
    ''' with a fallback: an empty string, -1 or False.
    ''' </summary>
    Public Shared Function Get_SettingValue_String(ByVal RowName_ As String) As String
        Dim result As String = ""
        Dim KeyValueSettings As GN_KeyValueSettings = New GN_KeyValueSettings
        result = GetStringValue(KeyValueSettings.Get_SettingValue(RowName_), "")
        Return result
    End Function
    ''' <summary>
    ''' -1 is the fallback handed to GetNumericValue, so a caller reading -1 cannot tell a stored -1
    ''' from a missing or unreadable value.
    ''' </summary>
    Public Shared Function Get_SettingValue_Numeric(ByVal RowName_ As String) As Decimal
        Dim Result As Decimal = -1
        Dim KeyValueSettings As GN_KeyValueSettings = New GN_KeyValueSettings
        Result = GetNumericValue(KeyValueSettings.Get_SettingValue(RowName_), -1)
        Return Result
    End Function
    Public Shared Function Get_SettingValue_Boolean(ByVal RowName_ As String) As Boolean
        Dim Result As Boolean = False
        Dim KeyValueSettings As GN_KeyValueSettings = New GN_KeyValueSettings
        Result = GetBooleanValue(KeyValueSettings.Get_SettingValue(RowName_), False)
        Return Result
    End Function

    ''' <summary>
    ''' Upserts a setting by opening its own connection and transaction. It inserts when the name is
    ''' not found, otherwise updates the found row, then commits. Returns True only after Commit
    ''' succeeds.
    ''' </summary>
    Public Shared Function Set_SettingValue(ByVal RowName_ As String, ByVal SettingValue_ As String) As Boolean
        Dim result As Boolean = False
        Dim MyCn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CnString)

        Dim Tr As SqlClient.SqlTransaction
        Try
            MyCn.Open()

            Tr = MyCn.BeginTransaction
            Dim GN_KeyValueSetting As New GN_KeyValueSettings(Tr, MyCn)

            ' A new identifier is made on every call but is used only by the insert branch.
            Dim UniqueIdentifierValue_ As String = Functions.Get_UniqueIdentifier().ToString
            ' Get_RowID opens its own connection, so this lookup runs outside Tr.
            Dim RowID As Long = GN_KeyValueSetting.Get_RowID(RowName_)

            If (RowID = -1) Then
                ' Exit Try skips Commit and leaves result False. The transaction stays pending
                ' until the connection is closed below, and closing a SqlConnection rolls back its
                ' pending transaction.
                If Not GN_KeyValueSetting.Insert_(RowName_, SettingValue_, "", UniqueIdentifierValue_) Then Exit Try
            Else
                If Not GN_KeyValueSetting.Update_(RowID, SettingValue_) Then Exit Try
            End If

            Tr.Commit()
            result = True

        Catch sqlExp As SqlException
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Set_SettingValue"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Set_SettingValue"
        End Try
        ' Runs after both the normal path and any caught exception, since there is no Finally
        ' block.
        If (MyCn.State = ConnectionState.Open) Then MyCn.Close()
        Return result
    End Function

    ''' <summary>
    ''' Clears Err_, then allows editing only when Select_By_RowID finds the row. Otherwise it sets
    ''' a not-found message in Err_ and shows it when IsShowErrMsg_ is True. Exceptions from
    ''' Select_By_RowID are not caught here.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim result As Boolean = False
        Err_.ClearErr()

        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            result = True
        End If

        ' And evaluates both operands; the message appears only when the check failed and display
        ' was requested.
        If (Not result And IsShowErrMsg_) Then Err_.MsgErr()
        Return result
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific message; it checks nothing beyond
    ''' the row existing.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim result As Boolean = False
        Err_.ClearErr()

        If (Select_By_RowID(RowID_).Rows.Count = 0) Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            result = True
        End If

        If (Not result And IsShowErrMsg_) Then Err_.MsgErr()
        Return result
    End Function
End Class
End Namespace
