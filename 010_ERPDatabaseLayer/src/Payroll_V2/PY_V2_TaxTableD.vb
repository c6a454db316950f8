Imports System.Data.SqlClient
Imports ERP_Common.ValidationsV2
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Namespace Payroll_V2
''' <summary>
''' Data-access layer for the rows of PY_V2_TaxTableD. Each row holds an amount range from
''' FromAmount to ToAmount with a percentage rate, under one PY_V2_TaxTableH_ID parent. Write
''' methods run on the caller's Connection and Transaction, while each read opens its own connection
''' from CnString. Exceptions are caught and recorded in Err_ with this class's name, and the caller
''' gets a False, -1, zero or empty-table result instead.
''' </summary>
Public Class PY_V2_TaxTableD

#Region "Table Constants"
    ''' <summary>
    ''' Prefix for Err_.ErrRutine. Each CRUD method appends its own name, while the Get_ methods
    ''' record only this prefix.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_V2_TaxTableD."
    ''' <summary>
    ''' The column-name constants below feed the name arrays of Insert_, Update_ and Delete_. They
    ''' also let callers address DataTable columns without literal strings.
    ''' </summary>
    Public Const TableName_ As String = "PY_V2_TaxTableD"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const PY_V2_TaxTableH_ID As String = "PY_V2_TaxTableH_ID"
    Public Const FromAmount As String = "FromAmount"
    Public Const ToAmount As String = "ToAmount"
    Public Const TaxRateInPercent As String = "TaxRateInPercent"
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

#Region "Constructor"
    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_; the select and Get_ methods ignore it.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Must already be usable before a write method is called, since those methods execute on it
    ''' without opening it.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Pairs a transaction with the connection it belongs to, so several writes made through this
    ''' instance share that transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. Set them before any write; reads work without
    ''' them.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "CRUD"
    ''' <summary>
    ''' Adds one tax bracket under the header PY_V2_TaxTableH_ID_. Returns True only when
    ''' ExecuteNonQuery completes; any exception leaves it False with details in Err_.
    ''' </summary>
    Public Function Insert_( _
        ByVal PY_V2_TaxTableH_ID_ As Int64, _
        ByVal FromAmount_ As Decimal, _
        ByVal ToAmount_ As Decimal, _
        ByVal TaxRateInPercent_ As Decimal, _
        ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String _
    ) As Boolean

        ' Starts False so every exit except a completed ExecuteNonQuery reports failure.
        Insert_ = False

        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' Company, user, Farsi date and time come from shared session state rather than
            ' parameters, so the row is always stamped with the current company and user.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Column names and values are matched by position, so FN and FV must keep the same
            ' order and length. Adding a column means adding to both arrays at the same index.
            ' IsActive, RowUpdateVersion and the server timestamp columns are not written here.
            Dim FN = New Object() _
            {
            GN_Company_ID, _
            PY_V2_TaxTableH_ID, _
            FromAmount, _
            ToAmount, _
            TaxRateInPercent, _
            RowDesc, _
            UniqueIdentifierValue, _
            InsertedBy, _
            FDateInsert, _
            FTimeInsert _
            }

            Dim FV = New Object() _
            {
            GN_Company_ID_, _
            PY_V2_TaxTableH_ID_, _
            FromAmount_, _
            ToAmount_, _
            TaxRateInPercent_, _
            RowDesc_, _
            UniqueIdentifierValue_, _
            InsertedBy_, _
            FDateInsert_, _
            FTimeInsert_ _
            }

            ' SQL_Builder returns a new command that replaces the one created above, so this is
            ' the command the Finally block disposes.
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, FN, FV)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.ExecuteNonQuery()
            Insert_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the amount range, rate and description of one row; the company, header, unique
    ''' identifier and IsActive stay as inserted. True means the statement ran, even when no row has
    ''' the given RowID.
    ''' </summary>
    Public Function Update_( _
        ByVal RowID_ As Int64, _
        ByVal FromAmount_ As Decimal, _
        ByVal ToAmount_ As Decimal, _
        ByVal TaxRateInPercent_ As Decimal, _
        ByVal RowDesc_ As String _
    ) As Boolean

        Update_ = False

        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()

            ' These two values are text expressions with a marker prefix instead of computed
            ' values. The server clock and the row's current version are therefore read when the
            ' statement executes; for example, a row at version 3 becomes version 4.
            Dim ServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FN = New Object() _
            {
            FromAmount, _
            ToAmount, _
            TaxRateInPercent, _
            RowDesc, _
            UpdatedBy, _
            FDateUpdate, _
            FTimeUpdate, _
            UpdateServerDateTime, _
            RowUpdateVersion _
            }

            Dim FV = New Object() _
            {
            FromAmount_, _
            ToAmount_, _
            TaxRateInPercent_, _
            RowDesc_, _
            UpdatedBy_, _
            FDateUpdate_, _
            FTimeUpdate_, _
            ServerDateTime_, _
            RowUpdateVersion_ _
            }

            ' The WHERE clause uses a named parameter, so @RowID must be added to the built
            ' command before it executes, as done next.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, FN, FV, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Cmd.ExecuteNonQuery()
            Update_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes one row by RowID. A RowID that matches nothing still returns True, because
    ''' ExecuteNonQuery's row count is not checked.
    ''' </summary>
    Public Function Delete_( _
        ByVal RowID_ As Int64 _
    ) As Boolean

        Delete_ = False

        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' A single name/value pair, the RowID column and its value, gives the delete
            ' condition.
            Dim FN = New Object() {RowID}
            Dim FV = New Object() {RowID_}

            Cmd = SQL_Builder.Build_Delete_Command(TableName_, FN, FV)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.ExecuteNonQuery()
            Delete_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Fetches one row by RowID with no company or header filter. An empty table means not found or
    ''' an error, and CanEdit and CanDelete rely on that.
    ''' </summary>
    Public Function Select_By_RowID( _
        ByVal RowID_ As Int64 _
    ) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        ' Because this is a separate connection from CnString, the read does not run inside
        ' Transaction_.
        Dim Cn As New SqlClient.SqlConnection(CnString)

        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cn.Open()

            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            Cmd.Connection = Cn

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cmd.Dispose()
            Da.Dispose()

            ' The connection is closed only if Open succeeded, so a failed Open does not cause a
            ' second error in the Finally block.
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        ' Guarantees the caller a non-Nothing table even after an exception, so callers can test
        ' Rows.Count directly.
        If Ds.Tables.Count = 0 Then Ds.Tables.Add(New DataTable)
        Select_By_RowID = Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the brackets of one header for the current company, filtered by activity state. Extra
    ''' conditions and the sort order are supplied as SQL text.
    ''' </summary>
    Public Function Select_All( _
        ByVal IsActive_ As ERP_Common.Enums.IsActive, _
        ByVal PY_V2_TaxTableH_ID_ As Int64, _
        ByVal Where_ As String, _
        ByVal SortFileds_ As String _
    ) As DataTable

        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)

        Dim Cmd As New SqlClient.SqlCommand
        Try

            Dim ISActiveCond_ As String = ""
            Dim StrSql As String
            Dim CMDSql As String

            ' An IsActive value not listed here leaves the condition empty and behaves like All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : ISActiveCond_ = ""
                Case ERP_Common.Enums.IsActive.Active : ISActiveCond_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.DeActive : ISActiveCond_ = "and (A.IsActive=0)"
            End Select

            StrSql = ""

            ' The inner query adds the inserting and updating users' names as InsertedBy_N and
            ' UpdatedBy_N. LEFT JOIN keeps rows with no matching user, giving them null names
            ' instead of dropping them.
            StrSql &= "SELECT A.*" & vbCrLf
            StrSql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            StrSql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            StrSql &= "FROM PY_V2_TaxTableD A " & vbCrLf
            StrSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            StrSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets each following condition start with AND unconditionally.
            StrSql &= "WHERE (1=1)" & vbCrLf
            StrSql &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSql &= "AND (A.PY_V2_TaxTableH_ID = @PY_V2_TaxTableH_ID)" & vbCrLf
            StrSql &= ISActiveCond_ & vbCrLf

            CMDSql = ""
            ' READ UNCOMMITTED lets this read see rows that other transactions have not yet
            ' committed, without waiting on their locks.
            CMDSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CMDSql &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ and SortFileds_ refer to computed columns
            ' such as InsertedBy_N as well as table columns.
            CMDSql &= "(" & StrSql & ")Q" & vbCrLf
            CMDSql &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as-is after WHERE (1=1), so it must be empty or begin with AND,
            ' e.g. "AND (FromAmount >= 1000)".
            CMDSql &= Where_ & vbCrLf
            ' A blank or whitespace SortFileds_ falls back to RowID order. A Nothing value makes
            ' Trim throw, which the general Catch turns into an empty table.
            If SortFileds_.Trim.Length > 0 Then
                CMDSql &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                CMDSql &= "ORDER BY RowID ASC" & vbCrLf
            End If

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = CMDSql

            With Cmd
                ' The company comes from the session rather than a parameter, so this method
                ' returns only the current company's rows.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@PY_V2_TaxTableH_ID", PY_V2_TaxTableH_ID_)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd.Dispose()
            Da.Dispose()

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        If Ds.Tables.Count = 0 Then Ds.Tables.Add(New DataTable)
        Select_All = Ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the largest RowID below RowID_ within the same header, for stepping backwards
    ''' through its rows. For example, with rows 5, 8 and 12, RowID_ 12 gives 8 and RowID_ 5 gives
    ''' -1.
    ''' </summary>
    Public Function Get_PreviousRowID( _
        ByVal PY_V2_TaxTableH_ID_ As Int64, _
        ByVal RowID_ As Int64 _
    ) As Int64

        ' -1 is the result both when no earlier row exists and when the query fails.
        Get_PreviousRowID = -1

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim CmmSql As String

            CmmSql = ""
            CmmSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' MAX over no rows yields NULL, and -1 is passed to GetNumericValue as the fallback
            ' for that case. Only the header is filtered, not the company.
            CmmSql &= "SELECT MAX(A.RowID) " & vbCrLf
            CmmSql &= "FROM PY_V2_TaxTableD A" & vbCrLf
            CmmSql &= "WHERE (A.PY_V2_TaxTableH_ID = @PY_V2_TaxTableH_ID)" & vbCrLf
            CmmSql &= "AND (A.RowID < @RowID)" & vbCrLf
            CmmSql &= "" & vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            ' CommandTimeout is in seconds.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = CmmSql

            With Cmd
                .Parameters.AddWithValue("@PY_V2_TaxTableH_ID", PY_V2_TaxTableH_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_PreviousRowID = CLng(GetNumericValue(Cmd.ExecuteScalar, -1))

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the smallest RowID of the header, the start point for navigation. The result is -1
    ''' when the header has no rows or the query fails.
    ''' </summary>
    Public Function Get_MinRowID( _
        ByVal PY_V2_TaxTableH_ID_ As Int64 _
    ) As Int64

        Get_MinRowID = -1

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim CmmSql As String

            CmmSql = ""
            CmmSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmmSql &= "SELECT MIN(A.RowID) " & vbCrLf
            CmmSql &= "FROM PY_V2_TaxTableD A" & vbCrLf
            CmmSql &= "WHERE (A.PY_V2_TaxTableH_ID = @PY_V2_TaxTableH_ID)" & vbCrLf
            CmmSql &= "" & vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = CmmSql

            Cmd.Parameters.AddWithValue("@PY_V2_TaxTableH_ID", PY_V2_TaxTableH_ID_)

            Get_MinRowID = CLng(GetNumericValue(Cmd.ExecuteScalar, -1))

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the largest RowID of the header, the usual start for stepping back with
    ''' Get_PreviousRowID. The result is -1 when there are no rows or on error.
    ''' </summary>
    Public Function Get_MaxRowID( _
        ByVal PY_V2_TaxTableH_ID_ As Int64 _
    ) As Int64

        Get_MaxRowID = -1

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim CmmSql As String

            CmmSql = ""
            CmmSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmmSql &= "SELECT MAX(A.RowID) " & vbCrLf
            CmmSql &= "FROM PY_V2_TaxTableD A" & vbCrLf
            CmmSql &= "WHERE (A.PY_V2_TaxTableH_ID = @PY_V2_TaxTableH_ID)" & vbCrLf
            CmmSql &= "" & vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = CmmSql

            Cmd.Parameters.AddWithValue("@PY_V2_TaxTableH_ID", PY_V2_TaxTableH_ID_)

            Get_MaxRowID = CLng(GetNumericValue(Cmd.ExecuteScalar, -1))

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads one row's lower bound. Nothing for a Decimal is 0, and 0D is also the fallback for a
    ''' NULL or missing row, so 0 can mean a stored zero, no such row, or an error.
    ''' </summary>
    Public Function Get_FromAmount( _
        ByVal RowID_ As Int64 _
    ) As Decimal

        Get_FromAmount = Nothing

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim CmmSql As String

            CmmSql = ""
            CmmSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmmSql &= "SELECT A.FromAmount " & vbCrLf
            CmmSql &= "FROM PY_V2_TaxTableD A" & vbCrLf
            CmmSql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            CmmSql &= "" & vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = CmmSql

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_FromAmount = GetNumericValue(Cmd.ExecuteScalar, 0D)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads one row's upper bound, with the same 0 result for a stored zero, a missing row or an
    ''' error as Get_FromAmount.
    ''' </summary>
    Public Function Get_ToAmount( _
        ByVal RowID_ As Int64 _
    ) As Decimal

        Get_ToAmount = Nothing

        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim CmmSql As String

            CmmSql = ""
            CmmSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            CmmSql &= "SELECT A.ToAmount " & vbCrLf
            CmmSql &= "FROM PY_V2_TaxTableD A" & vbCrLf
            CmmSql &= "WHERE (A.RowID = @RowID)" & vbCrLf
            CmmSql &= "" & vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = CmmSql

            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_ToAmount = GetNumericValue(Cmd.ExecuteScalar, 0D)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Only checks that the row still exists, returning True when Select_By_RowID finds it. A
    ''' failed lookup also returns an empty table and so reads as not found.
    ''' </summary>
    Public Function CanEdit( _
        ByVal RowID_ As Int64, _
        ByVal IsShowErrMsg_ As Boolean _
    ) As Boolean

        CanEdit = False

        ' Clearing first means the Err_ shown or inspected afterwards comes from this check, not
        ' from an earlier call.
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ' The Persian text says the selected record was not found in the database, so editing
            ' is not possible.
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If

        ' The message is shown only on failure and only when the caller asks, so callers that stay
        ' silent can inspect Err_ instead.
        If Not CanEdit And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

    End Function

    ''' <summary>
    ''' Uses the same existence test as CanEdit, with a not-found message for deletion. Nothing
    ''' else, such as dependent rows, is checked before allowing the delete.
    ''' </summary>
    Public Function CanDelete( _
        ByVal RowID_ As Int64, _
        ByVal IsShowErrMsg_ As Boolean _
    ) As Boolean

        CanDelete = False

        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If

        If Not CanDelete And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

    End Function
#End Region

End Class
End Namespace
