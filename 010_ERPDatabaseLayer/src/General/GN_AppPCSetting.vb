' Stores and reads one settings row per computer name: an automatic backup flag and a backup path.
' Insert_, Update_AutomaticBackUp and Delete_ run on the Connection and Transaction held by the
' instance, so the caller must supply those through the two-argument constructor or the
' properties, and must open and commit them itself. Every read method ignores both and opens its
' own connection from PublicVariables.CnString, which it closes in Finally. Each failure records
' its message, number and routine in Err_. The write methods and scalar getters then return False,
' -1 or "", while the two table selects rethrow.
Imports WelmeviaLibrary
Imports ERP_Common
Namespace General
Public Class GN_AppPCSetting
    ''' <summary>
    ''' Prefixed to the method name to fill Err_.ErrRutine, so a recorded error names the class and
    ''' routine that raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_AppPCSetting."
#Region " Structure "
    ''' <summary>
    ''' The column constants are passed to the SQL builder as field lists, so they must match the
    ''' table's real column names.
    ''' </summary>
    Public Const TableName_ As String = DBTables.General.GN_AppPCSetting
    Public Const RowID As String = DBColumns.GN_AppPCSetting.RowID
    Public Const ComputerName As String = DBColumns.GN_AppPCSetting.ComputerName
    Public Const AutomaticBackUp As String = DBColumns.GN_AppPCSetting.AutomaticBackUp
    Public Const BackUpPath As String = DBColumns.GN_AppPCSetting.BackUpPath
 
#End Region

#Region " Class Properties "
    ''' <summary>
    ''' Only the three write methods use this and Connection_. ADO.NET requires a non-Nothing
    ''' transaction to belong to the same connection, or ExecuteNonQuery throws.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction 'Keep transaction object more than one request to the database
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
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

#Region " Methods "
    ''' <summary>
    ''' Use this constructor before calling the write methods; the read methods work with either
    ''' constructor.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. A write method then throws on execute, the
    ''' general Catch records it, and the method returns False.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Supplies only ComputerName; the other columns get whatever the table gives them. It does not
    ''' check for an existing row with the same name, so repeated calls can create duplicates.
    ''' </summary>
    Public Function Insert_(ByVal ComputerName_ As String) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim Ret_ As Boolean = False
        Try
            Dim Fields_() As Object = {ComputerName}
            Dim Values_() As Object = {ComputerName_}
            cmd = WelmeviaSql.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' True only if at least one row was written; an exception leaves Ret_ False.
            If cmd.ExecuteNonQuery > 0 Then
                Ret_ = True
            End If
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            ' Joins the VB error number and the exception's ErrorCode with a slash, e.g. 5 and -1
            ' give "5/-1".
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            cmd.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Sets the flag and path on every row whose ComputerName matches. It returns True whenever no
    ''' exception occurs, even if no row matched. A caller that needs the row to exist should first
    ''' call Get_RowID_By_ComputerName and call Insert_ when it gets -1.
    ''' </summary>
    Public Function Update_AutomaticBackUp(ByVal ComputerName_ As String, ByVal AutomaticBackUp_ As Boolean, ByVal BackUpPath_ As String) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim Ret_ As Boolean = False
        Try
            Dim Fields_() As Object = {AutomaticBackUp, BackUpPath}
            Dim Values_() As Object = {AutomaticBackUp_, BackUpPath_}
            ' The @ComputerName placeholder is bound only after the builder returns the command,
            ' so this name must match the AddWithValue call below.
            Dim Where_ As String = "(ComputerName = @ComputerName)"
            cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, Where_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Timeout in seconds.
            cmd.CommandTimeout = 300
            cmd.Parameters.AddWithValue("@ComputerName", ComputerName_)
            cmd.ExecuteNonQuery()
            Ret_ = True
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_AutomaticBackUp"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_AutomaticBackUp"
        Finally
            cmd.Dispose()
        End Try
        Return Ret_
    End Function
 
    ''' <summary>
    ''' Deletes by RowID. A RowID that matches nothing returns False without setting Err_, so False
    ''' alone does not mean an error.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim Ret_ As Boolean = False
        Try
            Dim Fields_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}
            cmd = WelmeviaSql.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            If cmd.ExecuteNonQuery > 0 Then
                Ret_ = True
            End If
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Opens its own connection, so it does not see uncommitted changes from the instance
    ''' transaction and may wait on their locks. Unlike the scalar getters, failures are rethrown
    ''' after being recorded.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim dt As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cn.Open()
            Dim Where_ As String = "RowID = @RowID"
            cmd = WelmeviaSql.SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd
            ' The connection is already open, so Fill leaves it open and Finally closes it.
            da.Fill(dt)
        Catch ex As SqlClient.SqlException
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
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Fill creates the table even when no row matches, so a missing RowID gives a table with
        ' zero rows rather than an error.
        Return dt.Tables(0)
    End Function
    ''' <summary>
    ''' Can return several rows, because nothing in Insert_ prevents two rows with the same computer
    ''' name.
    ''' </summary>
    Public Function Select_By_ComputerName(ByVal ComputerName_ As String) As DataTable
        Dim dt As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cn.Open()
            Dim Where_ As String = "ComputerName = @ComputerName"
            cmd = WelmeviaSql.SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@ComputerName", ComputerName_)
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_ComputerName"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_ComputerName"
            Throw

        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return dt.Tables(0)
    End Function

    ''' <summary>
    ''' Returns -1 when no row matches, when the scalar is null, or when any error is caught. With
    ''' duplicate names, ExecuteScalar takes the first row returned, and no ORDER BY fixes which one
    ''' that is.
    ''' </summary>
    Public Function Get_RowID_By_ComputerName(ByVal ComputerName_ As String) As Int64
        Dim Ret_ As Int64 = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_ As String = ""
            ' Because this runs on a separate connection, READ UNCOMMITTED keeps it from blocking
            ' on locks held by an open write transaction. It can also return a row inserted by an
            ' Insert_ that is later rolled back.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT RowID " & vbCrLf
            Sql_ &= "FROM GN_AppPCSetting A" & vbCrLf
            Sql_ &= "WHERE (A.ComputerName = @ComputerName)" & vbCrLf
            Sql_ &= "" & vbCrLf
            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql_
            cmd.Parameters.AddWithValue("@ComputerName", ComputerName_)
            ' ExecuteScalar gives Nothing when no row matches; -1 is passed as the fallback value
            ' for the helper.
            Ret_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ComputerName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID_By_ComputerName"
        Finally
            cmd = Nothing
            ' Closes the connection on both success and failure; the State check skips Close when
            ' Open itself failed.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Returns False for no row, a null value, a stored false or a caught error. These cases cannot
    ''' be told apart, so check Err_ or Get_RowID_By_ComputerName when the difference matters.
    ''' </summary>
    Public Function Get_AutomaticBackUp(ByVal ComputerName_ As String) As Boolean
        Dim Ret_ As Boolean = False
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_ As String = ""
            ' Same dirty read as Get_RowID_By_ComputerName, so a flag changed but not yet
            ' committed by Update_AutomaticBackUp is already visible here.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT AutomaticBackUp " & vbCrLf
            Sql_ &= "FROM GN_AppPCSetting A" & vbCrLf
            Sql_ &= "WHERE (A.ComputerName = @ComputerName)" & vbCrLf
            Sql_ &= "" & vbCrLf
            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql_
            cmd.Parameters.AddWithValue("@ComputerName", ComputerName_)
            Ret_ = WelmeviaValidation.Validating.GetBooleanValue(cmd.ExecuteScalar, False)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_AutomaticBackUp"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_AutomaticBackUp"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Returns "" when no row matches, the path is null or an error is caught, so an empty result
    ''' does not prove a blank path is stored.
    ''' </summary>
    Public Function Get_BackUpPath(ByVal ComputerName_ As String) As String
        Dim Ret_ As String = ""
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT BackUpPath " & vbCrLf
            Sql_ &= "FROM GN_AppPCSetting A" & vbCrLf
            Sql_ &= "WHERE (A.ComputerName = @ComputerName)" & vbCrLf
            Sql_ &= "" & vbCrLf
            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql_
            cmd.Parameters.AddWithValue("@ComputerName", ComputerName_)
            ' The "" argument is the fallback handed to the helper for a missing or null scalar.
            Ret_ = WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_BackUpPath"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_BackUpPath"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Ret_
    End Function
#End Region

End Class
End Namespace
