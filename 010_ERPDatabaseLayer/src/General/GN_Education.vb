Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Common
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.FarsiDate

Namespace General
''' <summary>
''' Reads and writes GN_Education rows for the company and user held in PublicVariables. Insert_,
''' Update_ and Delete_ build commands through SQL_Builder and run them on the caller's Connection
''' and Transaction, so the caller opens, commits and rolls back. Select_By_RowID, Select_All,
''' IsUnique_RowName and Get_RowName each open their own connection from PublicVariables.CnString
''' and close it in Finally. Every method records failures in PublicVariables.Err_; the write
''' methods and the two lookups then return False or "", while the two selects rethrow. CanEdit and
''' CanDelete call Select_By_RowID to confirm the row still exists.
''' </summary>
Public Class GN_Education
    ''' <summary>
    ''' Prefix for ErrRutine, so a failure in Update_ is recorded as
    ''' "ERP_DatabaseLayer.General.GN_Education.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Education."
    ''' <summary>
    ''' Public, so callers can name the table; every query in this class is built from it.
    ''' </summary>
    Public Const TableName_ As String = "GN_Education"
    ''فیلدهای جدول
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
    
    ''' <summary>
    ''' Used only by the write methods; Select_By_RowID and the other readers ignore it and use
    ''' their own connection.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Must be open before Insert_, Update_ or Delete_ is called, because those methods attach it
    ''' to the command without opening it.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor, Connection and Transaction must be set through their properties
    ''' before any write method is called.
    ''' </summary>
    Public Sub New()
    End Sub
#Region "Insert Section"

    ''' <summary>
    ''' The company, the inserting user and the Farsi date and time are filled in here from shared
    ''' state rather than taken from the caller.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String
                                        ) As Boolean
        ' Stays False when no row is affected or when an exception is recorded in
        ' PublicVariables.Err_, since neither catch block rethrows.
        Insert_ = False
        Dim cmd_ As New SqlCommand
        Try
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' FN and FV are matched by position, so each column name must stay at the same index
            ' as its value and both arrays must keep the same length.
            Dim FN() As Object = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim FV() As Object = {GN_Company_ID_, RowName_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}

            cmd_ = SQL_Builder.Build_Insert_Command(TableName_, FN, FV)

            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            ' ExecuteNonQuery returns the count of affected rows, so True means at least one row
            ' was inserted.
            If cmd_.ExecuteNonQuery > 0 Then
                Insert_ = True
            End If
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                ' Joins the VB error number and the SqlException error code with "/", so ErrNumber
                ' becomes a string here but a plain number in the general catch.
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            cmd_.Dispose()
        End Try
    End Function

#End Region
#Region "Update Section"

    Public Function Update_(ByVal RowID_ As Long,
                            ByVal RowName_ As String,
                            ByVal RowDesc_ As String,
                            ByVal IsActive_ As Boolean
                                            ) As Boolean
        Update_ = False
        Dim cmd_ As New SqlCommand
        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values carry SQL text behind a "<<Sql_Keyword>>" prefix instead of literal
            ' data. For example, RowUpdateVersion_ becomes "<<Sql_Keyword>> (RowUpdateVersion + 1)
            ' ", so the stored version rises by one on each successful update.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            Dim FN() As Object = {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim FV() As Object = {RowName_, IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            cmd_ = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(" & RowID & " = @RowID)")

            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.Parameters.AddWithValue("@RowID", RowID_)
            If cmd_.ExecuteNonQuery > 0 Then
                Update_ = True
            End If
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd_.Dispose()
        End Try
    End Function

#End Region
#Region "Delete Section"

    ''' <summary>
    ''' The row is matched only by its RowID; unlike Select_All, there is no company filter.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim cmd_ As New SqlCommand
        Try
            Dim FN() As Object = {RowID}
            Dim FV() As Object = {RowID_}

            cmd_ = SQL_Builder.Build_Delete_Command(TableName_, FN, FV)

            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            If cmd_.ExecuteNonQuery > 0 Then
                Delete_ = True
            End If
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd_.Dispose()
        End Try
    End Function

#End Region
#Region "Select Section"

    ''' <summary>
    ''' Runs on a fresh connection outside any caller transaction. Errors are recorded in
    ''' PublicVariables.Err_ and then rethrown, so callers such as CanEdit see the exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand
        Try
            cn_.Open()
            cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            cmd_.Connection = cn_
            cmd_.Parameters.AddWithValue("@RowID", RowID_)
            da_.SelectCommand = cmd_
            da_.Fill(ds_)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            cmd_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try
        ' When no row matches, this returns an empty table rather than Nothing; CanEdit and
        ' CanDelete rely on that.
        Return ds_.Tables(0)
    End Function

    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cmd_ As New SqlCommand
        Try
            Dim Str_WhereActive As String = ""
            ' The filter starts with "and" so it can follow "WHERE (1=1)" directly; OnlyActive
            ' yields "and (A.IsActive=1)", and All adds nothing.
            Select Case IsActive_
                Case Enums.IsActive.All : Str_WhereActive = ""
                Case Enums.IsActive.OnlyActive : Str_WhereActive = "and (A." & IsActive & "=1)"
                Case Enums.IsActive.OnlyInactive : Str_WhereActive = "and (A." & IsActive & "=0)"
            End Select


            ' The inner query adds the inserting and updating users' names as InsertedBy_N and
            ' UpdatedBy_N. LEFT JOIN keeps rows whose user is missing or never set, with Nothing
            ' in those names.
            Dim Str_Select As String = ""
            Str_Select &= "SELECT A.*" & vbCrLf
            Str_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            Str_Select &= "FROM " & TableName_ & " A " & vbCrLf
            Str_Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            Str_Select &= "WHERE (1=1)" & vbCrLf
            ' Rows are always restricted to the current company, whatever Where_ contains.
            Str_Select &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Str_Select &= Str_WhereActive & vbCrLf

            Dim Str_All As String = ""
            ' Wrapping the inner query as Q lets Where_ filter on the joined aliases such as
            ' InsertedBy_N. Where_ is appended verbatim after "WHERE (1=1)", so a non-empty value
            ' must begin with AND or OR, and an empty string adds no filter.
            Str_All &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_All &= "SELECT * FROM " & vbCrLf
            Str_All &= "(" & Str_Select & ")Q" & vbCrLf
            Str_All &= "WHERE (1=1) " & vbCrLf
            Str_All &= Where_ & vbCrLf
            Str_All &= vbCrLf

            cn_.Open()
            cmd_.Connection = cn_
            cmd_.CommandType = CommandType.Text
            cmd_.CommandText = Str_All
            cmd_.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
            da_.SelectCommand = cmd_
            da_.Fill(ds_)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            cmd_.Dispose()
            da_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True only when no other row of the current company has this name. The check compares
    ''' RowName_ as given and in the forms returned by GetFarsi and GetArabic, and it excludes the
    ''' row whose RowID equals RowID_.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim cmd_ As New SqlCommand
        Dim Count_ As Long = 0
        IsUnique_RowName = False
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Try

            Dim Str_SQL As String = ""
            Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_SQL &= "SELECT COUNT(*) " & vbCrLf
            Str_SQL &= "FROM " & TableName_ & " A" & vbCrLf
            Str_SQL &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Str_SQL &= "AND ((A." & RowName & " = @" & RowName & ")" & vbCrLf
            Str_SQL &= "OR (A." & RowName & " = @" & RowName & "_Farsi" & ")" & vbCrLf
            Str_SQL &= "OR (A." & RowName & " = @" & RowName & "_Arabic" & "))" & vbCrLf
            ' Excluding the caller's own row means an edit of row 5 that keeps its name does not
            ' count row 5 and still reports unique.
            Str_SQL &= "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
            Str_SQL &= vbCrLf

            cn_.Open()
            cmd_.Connection = cn_
            cmd_.CommandTimeout = 2000
            cmd_.CommandType = CommandType.Text
            cmd_.CommandText = Str_SQL
            With cmd_
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@" & RowID, RowID_)
                ' A null scalar is turned into 0 before conversion, so only an actual positive
                ' count makes the name non-unique.
                Count_ = Convert.ToInt64(GetNumericValue(.ExecuteScalar, 0D))
                If Count_ = 0 Then
                    IsUnique_RowName = True
                Else
                    ' An exception caught below also leaves the result False, so "not unique" and
                    ' "check failed" look the same unless PublicVariables.Err_ is inspected.
                    IsUnique_RowName = False
                End If
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when no row has this RowID, when the stored name is null, or when an error is
    ''' recorded.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim cmd_ As New SqlCommand
        Get_RowName = ""
        Dim cn_ As New SqlConnection(PublicVariables.CnString)
        Try

            Dim Str_SQL As String = ""
            Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_SQL &= "SELECT A." & RowName & " " & vbCrLf
            Str_SQL &= "FROM " & TableName_ & " A" & vbCrLf
            Str_SQL &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Str_SQL &= vbCrLf

            cn_.Open()
            cmd_.Connection = cn_
            cmd_.CommandTimeout = 2000
            cmd_.CommandType = CommandType.Text
            cmd_.CommandText = Str_SQL
            With cmd_
                .Parameters.AddWithValue("@" & RowID, RowID_)
                Get_RowName = GetStringValue(.ExecuteScalar, "")
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Finally
            cmd_ = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try
    End Function

#End Region
#Region "CanEdit Section"

    ''' <summary>
    ''' PublicVariables.Err_ is cleared first, so the message shown on failure is the not-found text
    ''' set here rather than an earlier error.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim dt_ As DataTable

        CanEdit = False
        PublicVariables.Err_.ClearErr()

        ' An exception from Select_By_RowID is rethrown there and is not caught here, so it leaves
        ' CanEdit instead of producing False.
        dt_ = Select_By_RowID(RowID_)

        If dt_.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If

        ' The message is shown only when editing is refused and the caller asked for it; with
        ' IsShowErrMsg_ False, the text stays in PublicVariables.Err_ for the caller to read.
        If CanEdit = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
    End Function

    ''' <summary>
    ''' Mirrors CanEdit, with its own not-found message for deletion; it checks only that the row
    ''' exists, not whether other data refers to it.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim dt_ As DataTable

        CanDelete = False
        PublicVariables.Err_.ClearErr()

        dt_ = Select_By_RowID(RowID_)

        If dt_.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If

        If CanDelete = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
    End Function

#End Region
End Class

End Namespace
