Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Namespace Security
Public Class SC_FieldValueChangeHistoryD

    ' TableName : SC_FieldValueChangeHistoryD

#Region " Class Member Declarations "
    ''' <summary>
    ''' Prefix joined with the method name into Err_.ErrRutine, e.g.
    ''' "ERP_DatabaseLayer.Security.SC_FieldValueChangeHistoryD.Insert_", so each recorded error
    ''' names the routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_FieldValueChangeHistoryD."
    Public Const TableName_ As String = "SC_FieldValueChangeHistoryD"
    ''' <summary>
    ''' Column-name constants passed as the column list to the SQL builder by Insert_ and Delete_,
    ''' so each must match the real column name in the table.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SC_FieldValueChangeHistoryH_ID As String = "SC_FieldValueChangeHistoryH_ID"
    Public Const FieldCaption As String = "FieldCaption"
    Public Const OldValue As String = "OldValue"
    Public Const NewValue As String = "NewValue"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const ComputerNameInsert As String = "ComputerNameInsert"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    'Additional Field
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    '--------------------------
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Connection_ and Transaction_ are used only by Insert_ and Delete_; the Select and Can
    ''' methods open their own connection from CnString and so do not run inside this transaction.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Me.Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Me.Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor for writing inside a caller-owned transaction; the class only stores these
    ''' objects and never opens, commits, rolls back or closes them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        MyBase.New()
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; set them through the properties before
    ''' calling Insert_ or Delete_, while the Select and Can methods work without them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub
#End Region

    ''' <summary>
    ''' Returns True only after the command has run; any failure is recorded in Err_ and swallowed,
    ''' so callers must check the result, read Err_, and roll back the shared transaction themselves
    ''' if needed.
    ''' </summary>
    Public Function Insert_(ByVal SC_FieldValueChangeHistoryH_ID_ As Long, ByVal FieldCaption_ As String, ByVal OldValue_ As String, ByVal NewValue_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False
        Dim Cmd_ As New SqlCommand
        Try
            ' Company, inserting user, Farsi date, time and machine name come from the current
            ' session and computer, not from the parameters.
            Dim Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim ComputerName_ As String = My.Computer.Name
            ' Column and value arrays pair by position (GN_Company_ID with Company_ID_, through
            ' UniqueIdentifierValue with UniqueIdentifierValue_), so adding a column means
            ' inserting both at the same index; IsActive and the Update columns are not set here.
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _
                                      New Object() {GN_Company_ID, SC_FieldValueChangeHistoryH_ID, FieldCaption, OldValue, NewValue, RowDesc, InsertedBy, ComputerNameInsert, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                                      New Object() {Company_ID_, SC_FieldValueChangeHistoryH_ID_, FieldCaption_, OldValue_, NewValue_, RowDesc_, InsertedBy_, ComputerName_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_})
            Cmd_.Connection = Me.Connection_
            Cmd_.Transaction = Me.Transaction_
            Cmd_.ExecuteNonQuery()
            Insert_ = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            ' SQL errors give ErrNumber as "<Err.Number>/<SqlException.ErrorCode>"; other
            ' exceptions give Err.Number alone.
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd_.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by RowID alone with no company check; the affected-row count is ignored, so a RowID
    ''' with no row still returns True. CanDelete can be called first to confirm the row exists.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim Cmd_ As New SqlCommand
        Try

            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
                            New Object() {RowID}, _
                            New Object() {RowID_})

            Cmd_.Connection = Me.Connection_
            Cmd_.Transaction = Me.Transaction_
            Cmd_.ExecuteNonQuery()

            Delete_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads all columns of one row by RowID with no company filter, on a fresh connection; errors
    ''' are recorded in Err_ and then rethrown, unlike Insert_ and Delete_. No match gives an empty
    ''' table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Dt_ As New DataSet
        Dim DaTaAdap_ As New SqlDataAdapter
        Dim Conn_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try

            Conn_.Open()
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
                                                "RowID = @RowID")
            Cmd_.Connection = Conn_
            ' The parameter is added after the builder call, so the where text passed above must
            ' keep the name @RowID.
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            DaTaAdap_.SelectCommand = Cmd_
            DaTaAdap_.Fill(Dt_)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            DaTaAdap_.Dispose()
            ' Close runs only if Open succeeded, so a failed Open does not raise a second
            ' exception here.
            If Conn_.State = ConnectionState.Open Then Conn_.Close()
        End Try
        Return Dt_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the detail rows of one header in the current company, with the names of the header's
    ''' table, its system and the inserting and updating users joined in; Where_ and SortFileds_ are
    ''' appended to the outer query.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal SC_FieldValueChangeHistoryH_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim Dt_ As New DataSet
        Dim DaTaAdap_ As New SqlDataAdapter
        Dim Conn_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Dim strIsActive_ As String = ""
            ' All adds no filter, Checked appends "and (A.IsActive=1)", UnChecked "and
            ' (A.IsActive=0)"; any other value leaves the string empty, like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive_ = ""
                Case Enums.IsActive.Checked
                    strIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.UnChecked
                    strIsActive_ = "and (A.IsActive=0)"
            End Select
            Dim SqlStr_ As String = ""
            SqlStr_ += "SELECT A.*" + vbCrLf
            SqlStr_ += ",FFVCHT.RowName AS SC_Fix_FieldValueChangeHistoryTables_ID_N" + vbCrLf
            SqlStr_ += ",SFS.RowName AS SC_Fix_Systems_ID_N" + vbCrLf
            SqlStr_ += ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlStr_ += ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SqlStr_ += "FROM SC_FieldValueChangeHistoryD A " + vbCrLf
            ' LEFT JOINs keep detail rows even when the header, table, system or user row is
            ' missing; the matching _N columns are then NULL.
            SqlStr_ += "LEFT JOIN SC_FieldValueChangeHistoryH H ON A.SC_FieldValueChangeHistoryH_ID = H.RowID" + vbCrLf
            SqlStr_ += "LEFT JOIN SC_Fix_FieldValueChangeHistoryTables FFVCHT ON H.SC_Fix_FieldValueChangeHistoryTables_ID = FFVCHT.RowID" + vbCrLf
            SqlStr_ += "LEFT JOIN SC_Fix_Systems SFS ON FFVCHT.SC_Fix_Systems_ID = SFS.RowID" + vbCrLf
            SqlStr_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlStr_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            SqlStr_ += "WHERE (1=1)" + vbCrLf
            SqlStr_ += "AND (A.GN_Company_ID = @GN_Company_ID)" + vbCrLf
            SqlStr_ += "AND (A.SC_FieldValueChangeHistoryH_ID = @SC_FieldValueChangeHistoryH_ID)" + vbCrLf
            SqlStr_ += strIsActive_ + vbCrLf
            '------------------------------------------------------------------------
            Dim WrapStr_ As String = ""
            ' The isolation statement starts the batch, so this read does not wait on locks held
            ' by other transactions and can return uncommitted rows.
            WrapStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            WrapStr_ += "SELECT * FROM " + vbCrLf
            ' The inner query is aliased Q, so Where_ and SortFileds_ can refer to computed
            ' columns such as InsertedBy_N, but not to the aliases A, H, FFVCHT or SFS.
            WrapStr_ += "(" + SqlStr_ + ")Q" + vbCrLf
            WrapStr_ += "WHERE (1=1) " + vbCrLf
            ' Where_ follows "WHERE (1=1)", so it must be empty or start with AND, e.g. "AND
            ' FieldCaption = N'x'" gives "WHERE (1=1) AND FieldCaption = N'x'".
            WrapStr_ += Where_ + vbCrLf
            ' SortFileds_ must not be Nothing because Trim is called on it; an empty or blank
            ' value produces no ORDER BY.
            If SortFileds_.Trim.Length > 0 Then
                WrapStr_ += "ORDER BY " + SortFileds_ + vbCrLf
            Else
                WrapStr_ += vbCrLf
            End If
            WrapStr_ += vbCrLf

            Conn_.Open()
            Cmd_.Connection = Conn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = WrapStr_
            With Cmd_
                ' The company comes from CurrentCompanyInfo_.RowID, so rows of other companies are
                ' never returned even when the header ID matches.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_FieldValueChangeHistoryH_ID", SC_FieldValueChangeHistoryH_ID_)
            End With
            DaTaAdap_.SelectCommand = Cmd_
            DaTaAdap_.Fill(Dt_)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = CStr(Err.Number)
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_.Dispose()
            DaTaAdap_.Dispose()
            If Conn_.State = ConnectionState.Open Then Conn_.Close()
        End Try
        Return Dt_.Tables(0)
    End Function

    ''' <summary>
    ''' Clears Err_ first so an earlier error is not reported, then only checks that the row exists;
    ''' exceptions from Select_By_RowID are not caught here and reach the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        Err_.ClearErr()
        Dim Dt_ As DataTable = Select_By_RowID(RowID_)
        If Dt_.Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        ' The message box appears only when the check fails and IsShowErrMsg_ is True; otherwise
        ' the caller can read Err_.ErrDesc.
        If Not CanEdit And IsShowErrMsg_ = True Then Err_.MsgErr()
    End Function
    ''' <summary>
    ''' Same existence check as CanEdit with the delete message; nothing else, such as rows that
    ''' refer to this one, is checked.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        Err_.ClearErr()
        Dim Dt_ As DataTable = Select_By_RowID(RowID_)

        If Dt_.Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        If Not CanDelete And IsShowErrMsg_ = True Then Err_.MsgErr()
    End Function

End Class
End Namespace
