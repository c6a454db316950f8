' Reads and writes rows of the CR_Note table, which holds one note per row with company, audit and
' version columns. Insert_, Update_ and Delete_ build their commands through the SQL builder and
' run them on the connection and transaction the caller stores in the instance, so several writes
' can share one transaction. The read methods open their own connection from the global connection
' string instead. Every method catches its own exceptions, records the message, number and routine
' name in the shared Err_ object, and reports failure through its return value rather than by
' throwing. CanEdit and CanDelete combine a row lookup, an access check and the owner lookup to
' decide whether a note may be changed or removed.
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate
Imports ERP_Common

Namespace CRM
Public Class CR_Note
    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each catch block appends its method name, so a failed update is
    ''' reported as ERP_DatabaseLayer.CRM.CR_Note.Update_.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Note."

    ''' <summary>
    ''' Column-name constants that are passed to the SQL builder as field names, so they must match
    ''' the database columns exactly.
    ''' </summary>
    Public Const TableName_ As String = "CR_Note"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const Note as String = "Note"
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
    ''' Used only by Insert_, Update_ and Delete_. With the parameterless constructor both stay
    ''' Nothing until set, and running a command without a connection throws, which is caught and
    ''' turns into a False result.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Transaction = Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Connection = Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Returns True only when the insert ran without an exception. Company, user, Farsi date and
    ''' time are filled in from the current session, so the caller supplies just the note text,
    ''' description and unique identifier.
    ''' </summary>
    Public Function Insert_(ByVal Note_ as String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ as String) As Boolean
        Dim Ret As Boolean = False
        Dim Com_ As New SqlCommand

        Try
            ' Reading these session objects before they are set throws inside the Try, so the call
            ' fails with False rather than crashing.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim FieldsName(), FieldsValue() As Object
            ' FieldsName and FieldsValue are matched by position, so both arrays must keep the
            ' same order and length.
            FieldsName = New Object() {GN_Company_ID, Note, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            FieldsValue = New Object() {GN_Company_ID_, Note_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            Com_ = Build_Insert_Command(TableName_, FieldsName, FieldsValue)
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.ExecuteNonQuery()
            Ret = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Com_.Dispose()
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Overwrites the note's text, description and active flag and stamps who changed it and when.
    ''' GN_Company_ID and the insert audit columns are left untouched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal Note_ as String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim Ret As Boolean = False
        Dim Com_ As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpDate_ As String = strFarsiDate
            Dim FTimeUpDate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other fields, these two values are the <<Sql_Keyword>> prefix followed by
            ' SQL text: the server clock, and the stored version plus one. A row at version 4
            ' therefore gets the expression (4 + 1) = 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldsName(), FieldsValue() As Object

            FieldsName = New Object() {IsActive, Note, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, _
                                     UpdateServerDateTime, RowUpdateVersion}
            FieldsValue = New Object() {IsActive_, Note_, RowDesc_, UpdatedBy_, FDateUpDate_, FTimeUpDate_, _
                                     UpdateServerDateTime_, RowUpdateVersion_}
            ' The WHERE text refers to @RowID, so that parameter has to be added to the built
            ' command before it is executed.
            Com_ = Build_Update_Command(TableName_, FieldsName, FieldsValue, "(RowID = @RowID)")
            Com_.Connection = Connection_
            Com_.Transaction = Transaction_

            Com_.Parameters.AddWithValue("@RowID", RowID_)
            Com_.ExecuteNonQuery()
            Ret = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Com_.Dispose()
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' RowID is the only name/value pair handed to the builder. Because the affected-row count is
    ''' not checked, an unknown RowID also returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Ret As Boolean = False
        Dim Com_ As New SqlCommand

        Try
            Dim FieldsName(), FieldsValue() As Object
            FieldsName = New Object() {RowID}
            FieldsValue = New Object() {RowID_}

            Com_ = Build_Delete_Command(TableName_, FieldsName, FieldsValue)

            Com_.Connection = Connection_
            Com_.Transaction = Transaction_
            Com_.ExecuteNonQuery()
            Ret = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Com_.Dispose()
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Opens its own connection instead of using the instance's connection and transaction, and
    ''' closes it in Finally.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ret As New DataSet()
        Dim DA As New SqlDataAdapter()
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Com_ As New SqlCommand()

        Try
            Connection_.Open()
            Com_ = Build_SelectAll_Command(TableName_, "(RowID = @RowID)")
            Com_.Connection = Connection_
            Com_.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = Com_

            DA.Fill(Ret)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Com_.Dispose()
            DA.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        ' One table is returned. It is empty when no row matches the RowID or the read fails.
        If Ret.Tables.Count = 0 Then Return New DataTable()
        Return Ret.Tables(0)
    End Function
    ''' <summary>
    ''' Reads with READ UNCOMMITTED, so it can return note text written by transactions that have
    ''' not committed yet. An empty string is both the initial value kept after an exception and the
    ''' fallback passed for a missing value.
    ''' </summary>
    Public Function Get_Note(ByVal RowID_ As Int64) As String
        Dim Ret As String = ""
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Com_ As New SqlCommand()

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT A.Note " & vbCrLf
            Sql &= "FROM CR_Note A" & vbCrLf
            Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql &= "" & vbCrLf

            Connection_.Open()
            Com_.Connection = Connection_
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Sql
            Com_.Parameters.AddWithValue("@RowID", RowID_)

            Ret = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Com_.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Note"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Note"
        Finally
            Com_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' -1 is both the initial value kept after an exception and the fallback passed to
    ''' GetNumericValue for a missing row or NULL.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Int64) As Int64
        Dim Ret As Int64 = -1
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Com_ As New SqlCommand()

        Try
            Dim Sql As String = ""
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT A.InsertedBy " & vbCrLf
            Sql &= "FROM CR_Note A" & vbCrLf
            Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Sql &= "" & vbCrLf

            Connection_.Open()
            Com_.Connection = Connection_
            Com_.CommandTimeout = 2000
            Com_.CommandType = CommandType.Text
            Com_.CommandText = Sql
            Com_.Parameters.AddWithValue("@RowID", RowID_)

            Ret = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Com_.ExecuteScalar, -1))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Finally
            Com_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Clearing Err_ first keeps an earlier failure from being reported as the reason here. The
    ''' existence check runs before the permission check.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ret As Boolean = False

        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf ERP_DatabaseLayer.General.Functions.IsAccess(98003, False) = False AndAlso Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID Then
            ' Select_By_RowID or Get_InsertedBy may already have written a database error into
            ' ErrDesc; that message is kept instead of the ownership message.
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز ویرایش یادداشت های سایر کاربرها را ندارید"
        Else : Ret = True
        End If

        ' The message box appears only when the call is refused and the caller asked for it;
        ' otherwise the reason stays in Err_ for the caller to read.
        If Ret = False And IsShowErrMsg_ Then Err_.MsgErr()
        Return Ret
    End Function

    ''' <summary>
    ''' Follows the same steps as CanEdit, but the access check uses code 98006 and the messages
    ''' speak of deleting.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ret As Boolean = False

        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf ERP_DatabaseLayer.General.Functions.IsAccess(98006, False) = False AndAlso Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID Then
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز حذف یادداشت های سایر کاربرها را ندارید"
        Else : Ret = True
        End If

        If Ret = False And IsShowErrMsg_ Then Err_.MsgErr()
        Return Ret
    End Function
End Class
End Namespace
