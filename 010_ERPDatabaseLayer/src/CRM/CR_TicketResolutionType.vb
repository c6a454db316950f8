Option Strict On
Imports System
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace CRM
''' <summary>
''' Data access for the CR_TicketResolutionType table. The write methods run on the caller's
''' Connection and Transaction. The read methods open their own connection from
''' PublicVariables.CnString. None of them throw: a failure is recorded in PublicVariables.Err_ and
''' signalled by a False, empty or default result.
''' </summary>
Public Class CR_TicketResolutionType

#Region "[ Attributes ]"
    ''' <summary>
    ''' Prefix for ErrRutine, so each logged failure reads as this prefix followed by the method
    ''' name, for example "...CR_TicketResolutionType.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TicketResolutionType."
    Public Const TableName_ As String = "CR_TicketResolutionType"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const RowNameEn As String = "RowNameEn"
    Public Const SortIndex As String = "SortIndex"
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
    ''' Insert_, Update_, Update_SortIndex and Delete_ use this pair. Connection_ must already be
    ''' open before they run. Transaction_ may be Nothing when the connection has no pending
    ''' transaction. The Select and Can methods ignore both.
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
    ''' Lets several write calls share one caller-owned connection and transaction. This class never
    ''' opens, commits or closes them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor the Connection and Transaction properties must be set before any write
    ''' method is called. Otherwise ExecuteNonQuery fails, the failure is caught and the method
    ''' returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "[ Insert_ ]"
    ''' <summary>
    ''' Returns True whenever ExecuteNonQuery does not throw. The affected row count is not checked.
    ''' </summary>
    Public Function Insert_( _
                ByVal RowName_ As String, ByVal RowNameEn_ As String, _
                ByVal SortIndex_ As Decimal, _
                ByVal RowDesc_ As String, _
                ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Stays False if any step in the Try throws, so False always means the error details are
        ' in PublicVariables.Err_.
        Insert_ = False

        Dim sc As New SqlCommand
        Try
            ' Company and inserting user come from the current session, not from the arguments, so
            ' a row is always stamped with the logged-in company and user.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Names and Values are parallel arrays: the column at index i receives the value at
            ' index i. Adding a column means inserting it at the same position in both. IsActive,
            ' RowID and the server timestamp and version columns are not listed here.
            Dim Names As Object() = New Object() { _
                GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, _
                InsertedBy, FDateInsert, FTimeInsert, _
                UniqueIdentifierValue}

            Dim Values As Object() = New Object() { _
                GN_Company_ID_, RowName_, RowNameEn_, SortIndex_, RowDesc_, _
                InsertedBy_, FDateInsert_, FTimeInsert_, _
                UniqueIdentifierValue_}

            ' The builder returns a new command, replacing the one created above. Only the
            ' returned command gets a connection and is disposed in Finally.
            sc = SQL_Builder.Build_Insert_Command(TableName_, Names, Values)

            sc.Connection = Connection_
            sc.Transaction = Transaction_

            sc.ExecuteNonQuery()

            Insert_ = True
        Catch sqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(sqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            sc.Dispose()
        End Try
    End Function
#End Region

#Region "[ Update_ ]"
    ''' <summary>
    ''' Rewrites the editable columns and the update audit columns of one row. GN_Company_ID,
    ''' InsertedBy and the insert date and time are left as they were. A RowID that matches no row
    ''' still returns True.
    ''' </summary>
    Public Function Update_( _
                ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowNameEn_ As String, _
                ByVal SortIndex_ As Decimal, _
                ByVal RowDesc_ As String, _
                ByVal IsActive_ As Boolean) As Boolean
        Update_ = False

        Dim sc As New SqlCommand
        Try
            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values begin with the "<<Sql_Keyword>> " marker. The text after the marker
            ' is an SQL expression (the server clock, and the current RowUpdateVersion plus one)
            ' rather than a literal value.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> " & "GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> " & "(RowUpdateVersion + 1) "

            Dim Names As Object() = New Object() { _
                IsActive, RowName, RowNameEn, SortIndex, RowDesc, _
                UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim Values As Object() = New Object() { _
                IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, _
                UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' With RowID = "RowID" this yields "(RowID = @RowID)". The matching parameter is added
            ' to the command only after the builder returns it.
            Dim Update_Where As String = String.Format("({0} = @{0})", RowID)

            sc = SQL_Builder.Build_Update_Command(TableName_, Names, Values, Update_Where)

            sc.Connection = Connection_
            sc.Transaction = Transaction_
            ' Must follow the builder call: the builder creates the command, so a parameter added
            ' before it would be lost.
            sc.Parameters.AddWithValue("@" & RowID, RowID_)

            sc.ExecuteNonQuery()

            Update_ = True
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(exp.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            sc.Dispose()
        End Try
    End Function
#End Region

#Region "[ Update_SortIndex_ ]"
    ''' <summary>
    ''' Changes SortIndex alone on one row. Unlike Update_, it leaves UpdatedBy, the update date and
    ''' time, UpdateServerDateTime and RowUpdateVersion untouched.
    ''' </summary>
    Public Function Update_SortIndex( _
                ByVal RowID_ As Long, _
                ByVal SortIndex_ As Decimal) As Boolean
        Update_SortIndex = False

        Dim sc As New SqlCommand
        Try
            Dim Names As Object() = New Object() { _
                SortIndex}

            Dim Values As Object() = New Object() { _
                SortIndex_}
            Dim Update_Where As String = String.Format("({0} = @{0})", RowID)

            sc = SQL_Builder.Build_Update_Command(TableName_, Names, Values, Update_Where)

            sc.Connection = Connection_
            sc.Transaction = Transaction_
            sc.Parameters.AddWithValue("@" & RowID, RowID_)

            sc.ExecuteNonQuery()

            Update_SortIndex = True
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(exp.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            sc.Dispose()
        End Try
    End Function
#End Region

#Region "[ Delete_ ]"
    ''' <summary>
    ''' Passes RowID as the only name/value pair to Build_Delete_Command. Deleting a RowID that does
    ''' not exist still returns True when no exception occurs.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False

        Dim sc As New SqlCommand
        Try
            Dim Names_ As Object() = New Object() {RowID}
            Dim Values_ As Object() = New Object() {RowID_}

            sc = SQL_Builder.Build_Delete_Command(TableName_, Names_, Values_)

            sc.Connection = Connection_
            sc.Transaction = Transaction_

            sc.ExecuteNonQuery()

            Delete_ = True
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(exp.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            sc.Dispose()
        End Try
    End Function
#End Region

#Region "[ Select_ ]"

    ''' <summary>
    ''' Reads one row by RowID on a fresh connection, outside any transaction held in Transaction_.
    ''' The lookup is not limited to the current company.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim OutputData As New DataSet
        Dim sda As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim sc As New SqlCommand
        Try
            cn.Open()

            ' The literal "RowID = @RowID" is used here instead of the RowID constant, so it must
            ' match the parameter name added two lines below.
            sc = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            sc.Connection = cn
            sc.Parameters.AddWithValue("@RowID", RowID_)

            sda.SelectCommand = sc
            sda.Fill(OutputData)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            ' Runs on success and on failure. The connection is closed only if Open succeeded.
            sc.Dispose()
            sda.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        ' Fill adds a table even for zero rows, so no table means the Try failed. Callers then get
        ' an empty DataTable named after the table with no columns, and Rows.Count = 0 behaves the
        ' same as "not found".
        If OutputData.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return OutputData.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the current company's rows plus the display names of the inserting and updating
    ''' users.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim OutputData As New DataSet
        Dim sda As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim sc As New SqlCommand

        Try
            Dim IsActive_Where As String = ""

            ' Any enum value other than these three leaves IsActive_Where empty, so no active
            ' filter applies, the same as All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActive_Where = ""
                Case ERP_Common.Enums.IsActive.Yes
                    IsActive_Where = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    IsActive_Where = "and (A.IsActive=0)"
            End Select

            Dim Qry As String = ""
            Qry &= "SELECT A.*" & vbNewLine
            Qry &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            Qry &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            Qry &= "FROM CR_TicketResolutionType A " & vbNewLine
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no SC_UserInfo match; the _N
            ' column is then NULL.
            Qry &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Qry &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            Qry &= "WHERE (1=1)" & vbNewLine
            Qry &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Qry &= IsActive_Where & vbNewLine

            Dim Qry2 As String = ""
            ' Reads without shared locks, so rows from uncommitted transactions can appear in the
            ' result.
            Qry2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Qry2 &= "SELECT * FROM " & vbNewLine
            ' The inner query is wrapped as derived table Q, so the outer filter and ORDER BY see
            ' joined aliases such as InsertedBy_N as plain columns.
            Qry2 &= "(" & Qry & ")Q" & vbNewLine
            Qry2 &= "WHERE (1=1) " & vbNewLine
            Qry2 &= Where_ & vbNewLine
            ' A Nothing SortFileds_ throws on Trim inside the Try, so the method returns the empty
            ' fallback table. Blank or whitespace falls back to SortIndex order.
            If SortFileds_.Trim.Length > 0 Then
                Qry2 &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                Qry2 &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            Qry2 &= vbNewLine

            cn.Open()
            sc.Connection = cn
            sc.CommandType = CommandType.Text
            sc.CommandText = Qry2
            sc.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            sda.SelectCommand = sc
            sda.Fill(OutputData)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            sc.Dispose()
            sda.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        If OutputData.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return OutputData.Tables(0)
    End Function

    ''' <summary>
    ''' Same filtering and ordering rules as Select_All, but Q exposes only RowID and SortIndex.
    ''' Where_ and SortFileds_ can therefore refer to those two columns only.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim OutputData As New DataSet
        Dim sda As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim sc As New SqlCommand

        Try
            Dim IsActive_Where As String = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActive_Where = ""
                Case ERP_Common.Enums.IsActive.Yes
                    IsActive_Where = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    IsActive_Where = "and (A.IsActive=0)"
            End Select

            Dim Qry As String = ""
            Qry &= "SELECT A.RowID, A.SortIndex " & vbNewLine
            Qry &= "FROM CR_TicketResolutionType A " & vbNewLine
            Qry &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            Qry &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            Qry &= "WHERE (1=1)" & vbNewLine
            Qry &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Qry &= IsActive_Where & vbNewLine

            Dim Qry2 As String = ""
            Qry2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Qry2 &= "SELECT * FROM " & vbNewLine
            Qry2 &= "(" & Qry & ")Q" & vbNewLine
            Qry2 &= "WHERE (1=1) " & vbNewLine
            Qry2 &= Where_ & vbNewLine
            If SortFileds_.Trim.Length > 0 Then
                Qry2 &= "ORDER BY " & SortFileds_ & vbNewLine
            Else
                Qry2 &= "ORDER BY SortIndex ASC" & vbNewLine
            End If
            Qry2 &= vbNewLine

            cn.Open()
            sc.Connection = cn
            sc.CommandType = CommandType.Text
            sc.CommandText = Qry2
            sc.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            sda.SelectCommand = sc
            sda.Fill(OutputData)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                ' Failures here are logged under the routine name "Select_RowIDs", not the full
                ' method name.
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            sc.Dispose()
            sda.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        If OutputData.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return OutputData.Tables(0)
    End Function

    ''' <summary>
    ''' Returns one more than the largest SortIndex among all of the current company's rows, active
    ''' or not. For existing values 3 and 7 the query returns 8, and for a company with no rows
    ''' ISNULL makes it 0 + 1 = 1.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        ' Stays 1 if the query fails, so on error the method returns 1.
        Dim MaxSortIndex As Long = 1

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim sc As New SqlCommand
        Try
            Dim Qry As String = ""
            Qry &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Qry &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
            Qry &= "FROM CR_TicketResolutionType A" & vbNewLine
            Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            Qry &= vbNewLine

            cn.Open()
            sc.Connection = cn
            sc.CommandType = CommandType.Text
            sc.CommandText = Qry
            sc.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' CLng rounds to the nearest whole number with ties to even, so any fractional part of
            ' the scalar is lost before it is returned as Decimal.
            MaxSortIndex = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sc.ExecuteScalar(), 1D))
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            sc = Nothing

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return MaxSortIndex
    End Function

    ''' <summary>
    ''' True only when no other row of the current company has a matching RowName. The row with
    ''' RowID_ is excluded, so an edited record does not clash with itself, and a new record can
    ''' pass an ID no row has. Any failure leaves the result False.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        IsUnique_RowName = False

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim sc As New SqlCommand
        Try
            Dim Qry As String = ""
            Qry &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Qry &= "SELECT COUNT(*) " & vbNewLine
            Qry &= "FROM CR_TicketResolutionType A" & vbNewLine
            Qry &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' A name counts as taken if it equals the input as given or either variant produced by
            ' GetFarsi or GetArabic. Spellings that differ only in those character forms are
            ' therefore treated as duplicates.
            Qry &= "AND ((A.RowName = @RowName)" & vbNewLine
            Qry &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            Qry &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            Qry &= "AND (A.RowID <> @RowID)" & vbNewLine
            Qry &= vbNewLine

            cn.Open()
            sc.Connection = cn
            ' CommandTimeout is in seconds, so the count may wait up to 2000 seconds before
            ' failing.
            sc.CommandTimeout = 2000
            sc.CommandType = CommandType.Text
            sc.CommandText = Qry
            With sc
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' A NULL or otherwise non-numeric scalar is routed through GetNumericValue with 0D. A
            ' count of exactly 0 means unique.
            If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sc.ExecuteScalar(), 0D)) = 0 Then
                IsUnique_RowName = True
            Else
                IsUnique_RowName = False
            End If
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            sc = Nothing

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Editing is allowed only when the row still exists. The check reuses Select_By_RowID, so it
    ''' sees the row outside the caller's transaction.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False

        ' Cleared first so that a leftover error from an earlier call is not shown as this
        ' method's message.
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ' This not-found message also replaces any error Select_By_RowID recorded, because a
            ' failed read returns an empty table as well.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If

        ' The message box appears only on a negative result with IsShowErrMsg_ set. A True result
        ' never shows a message.
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific message. Nothing else, such as rows
    ''' referencing this one, is checked before allowing deletion.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False

        PublicVariables.Err_.ClearErr()
        ' A read failure and a truly missing row both yield zero rows here, so both block
        ' deletion.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If

        If CanDelete = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function
#End Region
End Class
End Namespace
