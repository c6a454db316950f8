' Provides data access for comment rows in the CR_Comment table: inserting, updating and deleting
' them, reading a row or single column by RowID, and deciding whether the current user may edit or
' delete a given comment. The write methods run on a caller-supplied connection and transaction,
' while the read methods open their own connection from CnString, so reads do not join that
' transaction. Every method catches its own exceptions, records the details in Err_, and returns a
' default result instead of rethrowing. CanEdit and CanDelete combine Select_By_RowID, an access
' check and Get_InsertedBy to decide whether a change is allowed.
Option Strict On
Imports System.Data.SqlClient
Imports ERP_Common
Namespace CRM
Public Class CR_Comment
#Region "Class_Info_Property"
#Region "Property Name Space"
    ''' <summary>
    ''' Prefixed to a method name to fill Err_.ErrRutine, so logged errors show the qualified
    ''' routine, for example "ERP_DatabaseLayer.CRM.CR_Comment.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Comment."
#End Region

#Region "Class Info"
    Public Const TableName_ As String = "CR_Comment"

#End Region

#Region "Column Property Name"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const Comment As String = "Comment"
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

#Region "Property Defines"
    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_; the command is attached to whatever transaction
    ''' is set here, or to none if it is Nothing.
    ''' </summary>
    Dim Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Dim Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
#End Region

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Supplying both values here lets the write methods run inside the caller's transaction; the
    ''' connection must already be open for ExecuteNonQuery to succeed.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, so a write made before Connection is set fails
    ''' with an exception that the write method catches, and it returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Method Insert Update Delete"
    Public Function Insert_(ByVal Comment_ As String, _
                  ByVal RowDesc_ As String, _
                  ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim RetVal As Boolean = False
        ' Created up front so the Finally block always has a command to dispose, even when the
        ' builder call throws before Cmd is reassigned.
        Dim Cmd As New SqlCommand

        Try
            ' Company, user, Persian date and formatted time are taken from the current session
            ' and library, not from the caller, so every insert is stamped with the current
            ' context.
            Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields and values are paired by position, so both arrays must keep the same length
            ' and order; columns left out here are not written by this insert.
            Dim Fields As Object() = {GN_Company_ID, _
                                        Comment, _
                                        RowDesc, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert, _
                                        UniqueIdentifierValue}

            Dim values As Object() = {GN_Company_ID_, _
                                      Comment_, _
                                      RowDesc_, _
                                      InsertedBy_, _
                                      FDateInsert_, _
                                      FTimeInsert_, _
                                      UniqueIdentifierValue_}

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields, values)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            ' True only means ExecuteNonQuery returned without an exception; the affected row
            ' count is not checked.
            RetVal = True
        Catch Ex As SqlException

            Err_.ErrDesc = Ex.Message
            ' Combines the VB Err.Number with the SqlException ErrorCode, for example
            ' "5/-2146232060", so both codes reach the error record.
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch Ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            Cmd.Dispose()
        End Try
        Return RetVal
    End Function

    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal Comment_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' The server-side expressions GETDATE() and (RowUpdateVersion + 1) are passed to the
            ' builder as strings tagged with the <<Sql_Keyword>> prefix instead of as values
            ' computed on the client.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Fields As Object() = {IsActive, _
                                      Comment, _
                                      RowDesc, _
                                      UpdatedBy, _
                                      FDateUpdate, _
                                      FTimeUpdate, _
                                      UpdateServerDateTime, _
                                      RowUpdateVersion}

            Dim values As Object() = {IsActive_, _
                                         Comment_, _
                                         RowDesc_, _
                                         UpdatedBy_, _
                                         FDateUpdate_, _
                                         FTimeUpdate_, _
                                         UpdateServerDateTime_, _
                                         RowUpdateVersion_}

            ' The condition names the parameter "@RowID", which is only bound after the builder
            ' returns, so the AddWithValue call below must use the same name.
            Dim SqlAddWhere As String = "(RowID = @" & RowID & ")"

            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields, values, SqlAddWhere)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
            Cmd.ExecuteNonQuery()
            ' An update that matches no row still returns True, because the number of affected
            ' rows is not inspected.
            RetVal = True
        Catch Ex As SqlException

            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch Ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Cmd.Dispose()
        End Try
        Return RetVal
    End Function

    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            ' RowID alone identifies the row to delete; the single-element arrays are paired the
            ' same way as in Insert_.
            Dim fields As Object() = {RowID}
            Dim Values As Object() = {RowID_}
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, fields, Values)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            RetVal = True

        Catch Ex As SqlException

            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch Ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            Cmd.Dispose()
        End Try
        Return RetVal
    End Function
#End Region

#Region "Method Select"
    ''' <summary>
    ''' Returns the full row as a DataTable; when the query fails before Fill creates a table, an
    ''' empty table named after TableName_ is returned, so callers can test Rows.Count without
    ''' checking for Nothing.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet()
        Dim Sda As New SqlDataAdapter()
        Dim Connection As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        Try
            Connection.Open()

            ' Produces "RowID = @RowID", and the matching parameter is bound on the next lines
            ' after the builder creates the command.
            Dim sqlCond As String = RowID & " = @" & RowID
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, sqlCond)
            Cmd.Connection = Connection
            Cmd.Parameters.AddWithValue("@" & RowID, RowID_)

            Sda.SelectCommand = Cmd
            Sda.Fill(DS)

        Catch Ex As SqlException

            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch Ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally
            Cmd.Dispose()
            Sda.Dispose()
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try
        ' A Fill that ran but matched no rows still creates a table, so this branch is reached
        ' only when the query did not complete.
        If DS.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return DS.Tables(0)
    End Function

    Public Function Get_Comment(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""

        Dim Connection As New SqlConnection(CnString)
        Dim Cmd As SqlCommand = New SqlCommand

        Try
            Dim sql As String = ""
            ' The read runs at READ UNCOMMITTED on its own connection, so it can see rows written
            ' but not yet committed by other transactions.
            sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            sql += "SELECT A.Comment " & ControlChars.CrLf
            sql += "FROM CR_Comment A" & ControlChars.CrLf
            sql += "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            sql += "" & ControlChars.CrLf

            Connection.Open()
            Cmd.Connection = Connection
            ' CommandTimeout is measured in seconds, so 2000 allows more than half an hour before
            ' the query is abandoned.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = sql

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteScalar yields the first column of the first row; the empty-string fallback
            ' given to GetStringValue is what is returned when no row matches.
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar, "")

        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Get_Comment"
        Catch Ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_Comment"
        Finally
            Cmd = Nothing
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return RetVal
    End Function
    Public Function Get_InsertedBy(ByVal RowID_ As Long) As Long
        ' -1 is returned when the row is missing or the query fails, and CanEdit and CanDelete
        ' compare it against the current user's RowID.
        Dim RetVal As Long = -1

        Dim Connection As New SqlConnection(CnString)
        Dim Cmd As SqlCommand = New SqlCommand

        Try
            Dim sql As String = ""
            sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            sql += "SELECT A.InsertedBy " & ControlChars.CrLf
            sql += "FROM CR_Comment A" & ControlChars.CrLf
            sql += "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            sql += "" & ControlChars.CrLf

            Connection.Open()
            Cmd.Connection = Connection
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = sql

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            RetVal = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1), Long)

        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Catch Ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Finally
            Cmd = Nothing
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
            End If
        End Try

        Return RetVal
    End Function

    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        ' Cleared first so the later IsNullOrEmpty test only sees messages set during this call,
        ' for example by IsAccess or Get_InsertedBy.
        Err_.ClearErr()


        ' Order of checks: the row must exist, then holders of access code 98004 may edit any
        ' comment, and otherwise only the user who inserted it may. Example: a user with RowID 5
        ' without that access may edit a row inserted by 5 but not one inserted by 7.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf General.Functions.IsAccess(98004, False) = False Then
            If Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID Then
                ' When Get_InsertedBy failed, it has already written its own error to
                ' Err_.ErrDesc, so the ownership message does not overwrite it.
                If String.IsNullOrEmpty(Err_.ErrDesc) Then
                    Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                                   "شما مجوز ویرایش دیدگاه های سایر کاربرها را ندارید"
                End If
            Else
                RetVal = True
            End If
        Else
            RetVal = True
        End If

        ' The message is shown only for a refusal and only when the caller asks for it; otherwise
        ' the reason stays in Err_ for the caller to read.
        If RetVal = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Follows the same sequence as CanEdit but checks access code 98007, so delete and edit
    ''' permissions are granted separately.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        Err_.ClearErr()


        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf General.Functions.IsAccess(98007, False) = False Then
            ' When a non-owner is refused and nothing else is recorded, the ownership message is
            ' stored; the same user who may edit a comment may also delete it.
            If Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID Then
                If String.IsNullOrEmpty(Err_.ErrDesc) Then
                    Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                                   "شما مجوز حذف دیدگاه های سایر کاربرها را ندارید"
                End If
            Else
                RetVal = True
            End If
        Else
            RetVal = True
        End If

        If RetVal = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return RetVal
    End Function

#End Region

End Class
End Namespace
