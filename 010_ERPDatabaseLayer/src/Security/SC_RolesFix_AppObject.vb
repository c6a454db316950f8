Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Msg

Namespace Security
''' <summary>
''' Reads and writes the SC_RolesFix_AppObject table, which links a role either to an application
''' object or to a menu entry. Insert_, Delete_ and Delete_Menue run on the Connection and
''' Transaction held by the instance, so the caller must set both before calling them and must
''' commit or roll back itself. The read methods ignore those properties: each opens its own
''' connection from PublicVariables.CnString, reads uncommitted data and closes the connection in
''' Finally. The write methods and IsAccessMenue never throw. They record failures in Err_ and
''' return False. Select_By_RowID, Select_All, IsUnique_Roles_ID and Get_RowID pass a SqlException
''' to ErrSql instead of recording it in Err_.
''' </summary>
Public Class SC_RolesFix_AppObject

    ''' <summary>
    ''' Prefix for Err_.ErrRutine, to which each method appends its own name, so a failed insert is
    ''' reported as this path ending in "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = _
    "SR_DatabaseLayer\" & _
    "Namespace Security\" & _
    "Public Class SC_RolesFix_AppObject\"

    ''' <summary>
    ''' Table name given to the SQL builder calls; the hand-written queries below repeat it
    ''' literally and must be kept in step.
    ''' </summary>
    Public Const TableName_ As String = "SC_RolesFix_AppObject"

    ''' <summary>
    ''' Column names used as field names in the builder arrays; they must match the table's columns
    ''' exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const SC_Roles_ID As String = "SC_Roles_ID"
    Public Const SC_Fix_AppObject_ID As String = "SC_Fix_AppObject_ID"
    Public Const GN_Menue_ID As String = "GN_Menue_ID"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Used only by the write methods. A failure inside them does not roll anything back here, so
    ''' the caller decides what happens to the shared transaction.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
    Public Property Connection() As SqlConnection

    Public Sub New( _
    ByVal _Transaction As SqlTransaction, _
    ByVal _Connection As SqlConnection)

        Transaction = _Transaction
        Connection = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, which suits the read methods. A write method
    ''' called on such an instance fails at ExecuteNonQuery, records the error in Err_ and returns
    ''' False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Inserts one grant row. Passing -1 for either optional ID stores NULL instead. For example,
    ''' Insert_(5, -1, 12) writes a menu-only row for role 5 with no app object, which is the kind
    ''' of row Delete_Menue removes.
    ''' </summary>
    Public Function Insert_( _
            ByVal SC_Roles_ID_ As Long, _
            ByVal SC_Fix_AppObject_ID_ As Object, _
            ByVal GN_Menue_ID_ As Object _
        ) As Boolean
        Dim Result As Boolean = False

        Dim Cmd As New SqlCommand

        Try

            ' The parameters are Object so they can hold DBNull.Value after this swap; -1 is the
            ' caller's marker for "no value".
            If SC_Fix_AppObject_ID_ = -1 Then
                SC_Fix_AppObject_ID_ = DBNull.Value
            End If

            If GN_Menue_ID_ = -1 Then
                GN_Menue_ID_ = DBNull.Value
            End If

            ' Names and values are matched by position, so both arrays must keep the same order.
            Dim FieldsName_() As Object = { _
            SC_Roles_ID, _
            SC_Fix_AppObject_ID, _
            GN_Menue_ID}
            Dim FieldsValue_() As Object = { _
            SC_Roles_ID_, _
            SC_Fix_AppObject_ID_, _
            GN_Menue_ID_}

            ' The builder returns a new command, which is then bound to the shared connection and
            ' transaction below.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command( _
                                          TableName_, _
                                          FieldsName_, _
                                          FieldsValue_)

            ' 5 * 60 gives a 300-second timeout.
            Cmd.CommandTimeout = 5 * 60
            Cmd.Connection = Connection
            Cmd.Transaction = Transaction
            Cmd.ExecuteNonQuery()

            ' True only means no exception was raised; the number of affected rows is not checked.
            Result = True

        Catch ex As SqlException
            ' ErrNumber joins the VB Err.Number and the SQL ErrorCode with a slash so both can be
            ' seen.
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Information.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Information.Err.Description
            Err_.ErrNumber = CStr(Information.Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Deletes by primary key only. A RowID that does not exist still returns True, because no row
    ''' count is checked.
    ''' </summary>
    Public Function Delete_( _
            ByVal RowID_ As Long _
        ) As Boolean

        Dim Result As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            Dim FieldsName_() As Object = { _
                RowID}

            Dim FieldsValue_() As Object = { _
                RowID_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command( _
                                          TableName_, _
                                          FieldsName_, _
                                          FieldsValue_)

            Cmd.CommandTimeout = 5 * 60
            Cmd.Connection = Connection
            Cmd.Transaction = Transaction
            Cmd.ExecuteNonQuery()
            Result = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Information.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Information.Err.Description
            Err_.ErrNumber = CStr(Information.Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Removes every row of the role whose SC_Fix_AppObject_ID is NULL, that is, the menu rows
    ''' inserted with -1. Rows that link the role to app objects are left in place.
    ''' </summary>
    Public Function Delete_Menue( _
            ByVal SC_Roles_ID_ As Long _
            ) As Boolean

        Dim Result As Boolean = False
        Dim Cmd As New SqlCommand

        Try

            Dim SQLStr_ As String = ""
            SQLStr_ &= "DELETE dbo.SC_RolesFix_AppObject" & vbCrLf
            SQLStr_ &= "WHERE (SC_Roles_ID = @SC_Roles_ID)" & vbCrLf
            ' This NULL test is what keeps app-object grants out of the delete.
            SQLStr_ &= "AND (SC_Fix_AppObject_ID IS NULL)" & vbCrLf
            SQLStr_ &= "" & vbCrLf

            Cmd.CommandTimeout = 5 * 60
            Cmd.Connection = Connection
            Cmd.Transaction = Transaction
            Cmd.CommandText = SQLStr_

            With Cmd
                .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                .ExecuteNonQuery()
            End With

            Result = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Information.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Delete_Menue"
        Catch ex As Exception
            Err_.ErrDesc = Information.Err.Description
            Err_.ErrNumber = CStr(Information.Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Delete_Menue"
        Finally
            Cmd.Dispose()
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Runs on its own connection, not the shared transaction, so rows inserted in an uncommitted
    ''' transaction on another connection may not be seen. DT stays the empty table created above
    ''' unless Fill succeeds, so a missing RowID yields a table with no rows.
    ''' </summary>
    Public Function Select_By_RowID( _
            ByVal RowID_ As Long _
            ) As DataTable

        Dim DS As New DataSet
        Dim DT As New DataTable
        Dim DA As New SqlDataAdapter

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Cn.Open()
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
                                                             "RowID = @RowID")
            ' This timeout is 2000 seconds, much longer than the 300 seconds used by the write
            ' methods.
            Cmd.CommandTimeout = 2000
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = Cmd
            DA.Fill(DS)
            DT = DS.Tables(0)

        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Catch ex As Exception
            Throw
        Finally
            Cmd.Dispose()
            DS.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DT
    End Function


    ''' <summary>
    ''' Lists a role's app-object grants for one system. Because both joins are INNER, rows with a
    ''' NULL SC_Fix_AppObject_ID (menu rows) never appear in the result.
    ''' </summary>
    Public Function Select_All( _
            ByVal SC_Fix_Systems_ID_ As Integer, _
            ByVal SC_Roles_ID_ As Long, _
            ByVal SC_Fix_AppObjectType_ID_ As Integer, _
            ByVal Where_ As String _
        ) As DataTable

        Dim DS As New DataSet
        Dim DT As New DataTable
        Dim DA As New SqlDataAdapter

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim SQLStr_ As String = ""
            SQLStr_ &= "SELECT A.RowID" & vbCrLf
            SQLStr_ &= ",FAOT.RowName AS SC_Fix_AppObjectType_ID_N" & vbCrLf
            SQLStr_ &= ",FAO.RowName AS SC_Fix_AppObject_ID_N" & vbCrLf
            SQLStr_ &= "FROM SC_RolesFix_AppObject A" & vbCrLf
            SQLStr_ &= "INNER JOIN SC_Fix_AppObject FAO ON A.SC_Fix_AppObject_ID = FAO.RowID" & vbCrLf
            SQLStr_ &= "INNER JOIN SC_Fix_AppObjectType FAOT ON FAO.SC_Fix_AppObjectType_ID = FAOT.RowID" & vbCrLf
            SQLStr_ &= "WHERE (A.SC_Roles_ID = @SC_Roles_ID)" & vbCrLf
            SQLStr_ &= "AND (FAOT.SC_Fix_Systems_ID = @SC_Fix_Systems_ID)" & vbCrLf

            ' A type ID of 0 or less means all types. The matching parameter is still added below,
            ' where it simply goes unused.
            If SC_Fix_AppObjectType_ID_ > 0 Then
                SQLStr_ &= "AND (FAO.SC_Fix_AppObjectType_ID = @SC_Fix_AppObjectType_ID)" & vbCrLf
            End If
            SQLStr_ &= "" & vbCrLf

            ' Wrapping the query as the derived table Q lets Where_ refer to the aliased columns
            ' RowID, SC_Fix_AppObjectType_ID_N and SC_Fix_AppObject_ID_N.
            Dim Str_ As String =
            " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf &
            "SELECT * FROM " & vbCrLf &
            "(" & SQLStr_ & ")Q"
            Str_ &= vbCrLf

            ' WHERE (1=1) lets Where_ be empty or start with "AND ...". Where_ is appended as
            ' text, not as a parameter.
            Str_ &= "WHERE (1=1) " & vbCrLf
            Str_ &= Where_ & vbCrLf

            Str_ &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandTimeout = 2000
            Cmd.CommandText = Str_

            With Cmd
                .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                .Parameters.AddWithValue("@SC_Fix_Systems_ID", SC_Fix_Systems_ID_)
                .Parameters.AddWithValue("@SC_Fix_AppObjectType_ID", SC_Fix_AppObjectType_ID_)
            End With

            DA.SelectCommand = Cmd
            DA.Fill(DS)
            DT = DS.Tables(0)

        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Catch ex As Exception
            Throw
        Finally
            Cmd.Dispose()
            DA.Dispose()
            DS.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' True when no row other than RowID_ links the same role and app object. For example, if role
    ''' 3 and object 7 exist only at RowID 10, checking with RowID 10 counts 0 and returns True,
    ''' while checking with any other RowID counts 1 and returns False.
    ''' </summary>
    Public Function IsUnique_Roles_ID( _
            ByVal RowID_ As Long, _
            ByVal SC_Roles_ID_ As Long, _
            ByVal SC_Fix_AppObject_ID_ As Integer _
            ) As Boolean

        Dim Result As Boolean = False

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Dim _Value As Long

        Try
            Dim Str_ As String = ""

            ' Menu rows have NULL in SC_Fix_AppObject_ID and never match the equality test, so
            ' they are never counted here.
            Str_ &=
            " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf &
            "SELECT COUNT(*) " & vbCrLf &
            "FROM SC_RolesFix_AppObject A" & vbCrLf &
            "WHERE (A.RowID <> @RowID)" & vbCrLf &
            "AND (A.SC_Fix_AppObject_ID = @SC_Fix_AppObject_ID)" & vbCrLf &
            "AND (A.SC_Roles_ID = @SC_Roles_ID)" & vbCrLf &
            ""
            Str_ &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandTimeout = 2000
            Cmd.CommandText = Str_

            With Cmd
                .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                .Parameters.AddWithValue("@SC_Fix_AppObject_ID", SC_Fix_AppObject_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)

                ' The scalar passes through GetNumericValue with 0 as the fallback before the zero
                ' test.
                _Value = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0))
                If _Value = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Catch ex As Exception
            ' Any failure leaves Result False, so an error reads as "not unique".
            Err_.ErrDesc = Information.Err.Description
            Err_.ErrNumber = CStr(Information.Err.Number)
            Err_.ErrRutine = ClassFullName_ & "IsUnique_Roles_ID"
        Finally
            Cmd.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Returns the RowID of the role's link to the app object, or -1 when none exists or the query
    ''' fails. With duplicates, TOP 1 has no ORDER BY, so which RowID comes back is not fixed.
    ''' </summary>
    Public Function Get_RowID( _
             ByVal SC_Roles_ID_ As Long, _
             ByVal SC_Fix_AppObject_ID_ As Integer _
             ) As Long

        Dim Result As Long = -1

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim Str_ As String = ""

            Str_ &=
            " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf &
            "SELECT TOP 1 A.RowID " & vbCrLf &
            "FROM SC_RolesFix_AppObject A" & vbCrLf &
            "WHERE (1 = 1)" & vbCrLf &
            "AND (A.SC_Fix_AppObject_ID = @SC_Fix_AppObject_ID)" & vbCrLf &
            "AND (A.SC_Roles_ID = @SC_Roles_ID)" & vbCrLf &
            ""
            Str_ &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandTimeout = 2000
            Cmd.CommandText = Str_

            With Cmd
                .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                .Parameters.AddWithValue("@SC_Fix_AppObject_ID", SC_Fix_AppObject_ID_)

                ' The -1 passed as the fallback becomes the "not found" result when no row comes
                ' back.
                Result = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Catch ex As Exception
            Err_.ErrDesc = Information.Err.Description
            Err_.ErrNumber = CStr(Information.Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' True when at least one row gives the role the menu entry. Errors are recorded in Err_ and
    ''' leave Result False, so a failed query reads as no access.
    ''' </summary>
    Public Function IsAccessMenue( _
            ByVal SC_Roles_ID_ As Long, _
            ByVal GN_Menue_ID_ As Long _
            ) As Boolean
        Dim Result As Boolean = False

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Dim _Value As Long

        Try
            Dim Str_ As String = ""

            Str_ &=
            " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf &
            "SELECT COUNT(*)" & vbCrLf &
            "FROM SC_RolesFix_AppObject A" & vbCrLf &
            "WHERE (A.SC_Roles_ID = @SC_Roles_ID)" & vbCrLf &
            "AND (A.GN_Menue_ID = @GN_Menue_ID)" & vbCrLf &
            ""
            Str_ &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandTimeout = 2000
            Cmd.CommandText = Str_

            With Cmd
                .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                .Parameters.AddWithValue("@GN_Menue_ID", GN_Menue_ID_)
                _Value = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0))
                ' Any count above zero grants access, so duplicate rows do not change the answer.
                If _Value > 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End With

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Information.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "IsAccessMenue"
        Catch ex As Exception
            Err_.ErrDesc = Information.Err.Description
            Err_.ErrNumber = CStr(Information.Err.Number)
            Err_.ErrRutine = ClassFullName_ & "IsAccessMenue"
        Finally
            Cmd.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result
    End Function
End Class
End Namespace
