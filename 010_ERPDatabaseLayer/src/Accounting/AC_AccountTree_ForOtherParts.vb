Imports ERP_Common

Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Imports System.Data.SqlClient

Namespace Accounting
Public Class AC_AccountTree_ForOtherParts

    ''' <summary>
    ''' Prefix for ErrRutine in every catch block, so a recorded error names this class and the
    ''' method that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "Accounting.Accounting.AC_AccountTree_ForOtherParts."

    ''' <summary>
    ''' Table and column names shared by the column arrays below and by callers that read the
    ''' returned DataTables; renaming a column means changing it here and in every hand-written SQL
    ''' string in this class.
    ''' </summary>
    Public Const TableName_ As String = "AC_AccountTree_ForOtherParts"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
    Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
    Public Const AC_Fix_AutoDocAccountType_ID As String = "AC_Fix_AutoDocAccountType_ID"
    Public Const OtherParts_RowID As String = "OtherParts_RowID"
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
    ''' Insert_, Update_ and both Delete_ overloads run on this connection and transaction, so those
    ''' writes can join a caller's transaction; the Select and Get methods ignore them and open
    ''' their own connection.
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
    ''' Use this constructor before calling any write method, since the writes do not open a
    ''' connection themselves.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Without arguments the connection and transaction stay Nothing until the properties are set,
    ''' so only the read methods are usable as constructed.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Adds one account mapping for a row of another part under an auto-doc account type, stamped
    ''' with the current company, financial year, user, date and time. Returns True only when the
    ''' insert affects at least one row; on any exception it returns False and records the error in
    ''' PublicVariables.Err_ instead of throwing.
    ''' </summary>
    Public Function Insert_(ByVal OtherParts_RowID_ As Long _
                            , ByVal AC_Fix_AutoDocAccountType_ID_ As Enums.AC_Fix_AutoDocAccountType _
                            , ByVal AC_AccountTree_ID_ As Object _
                            ) As Boolean

        Insert_ = False
        Dim Insert_Command As New SqlCommand
        Try
            ' -1 is the caller's way of saying "no account": for example, passing -1 stores NULL
            ' in AC_AccountTree_ID, while passing 57 stores 57.
            If AC_AccountTree_ID_ = -1 Then
                AC_AccountTree_ID_ = DBNull.Value
            End If

            ' Company, financial year and user come from session-wide PublicVariables, not from
            ' parameters, so the row always belongs to whatever company and year are current at
            ' call time.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim AC_FinancialYear_ID_ As Integer = PublicVariables.CurrentFinancialYearInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' ColumnArr and ParameterArr are parallel; SQL_Builder pairs them by position, so both
            ' must keep the same length and order.
            Dim ColumnArr As Object() = {GN_Company_ID, AC_FinancialYear_ID, OtherParts_RowID, AC_Fix_AutoDocAccountType_ID, AC_AccountTree_ID, InsertedBy, FDateInsert, FTimeInsert}
            Dim ParameterArr As Object() = {GN_Company_ID_, AC_FinancialYear_ID_, OtherParts_RowID_, AC_Fix_AutoDocAccountType_ID_, AC_AccountTree_ID_, InsertedBy_, FDateInsert_, FTimeInsert_}

            ' The builder returns a new command that replaces the empty one created above; Finally
            ' disposes whichever object the variable holds at that point.
            Insert_Command = SQL_Builder.Build_Insert_Command(TableName_, ColumnArr, ParameterArr)

            Insert_Command.Connection = Me.Connection_
            Insert_Command.Transaction = Me.Transaction_

            ' ExecuteNonQuery returns the number of affected rows, so 0 leaves the result False
            ' without raising an error.
            If Insert_Command.ExecuteNonQuery > 0 Then
                Insert_ = True
            End If

        Catch ex As SqlClient.SqlException
            ' SQL errors keep the server message and combine the VB Err.Number with the
            ' exception's ErrorCode, separated by a slash.
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Insert_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Changes only the account of an existing row plus its update stamps; company, year, type and
    ''' OtherParts_RowID are left as inserted. Returns True only if a row with RowID_ exists and was
    ''' updated.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal AC_AccountTree_ID_ As Object) As Boolean

        Update_ = False
        Dim Update_Command As New SqlCommand
        Try

            ' Same -1-means-NULL rule as Insert_, so clearing an account is done by passing -1.
            If AC_AccountTree_ID_ = -1 Then
                AC_AccountTree_ID_ = DBNull.Value
            End If

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values carry SQL expression text behind a marker prefix rather than plain
            ' data, for SQL_Builder to handle: the server clock for UpdateServerDateTime and the
            ' row's own counter plus one for RowUpdateVersion.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnArr As Object() = {AC_AccountTree_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ParameterArr As Object() = {AC_AccountTree_ID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The where text refers to @RowID, which is not among the column values, so that
            ' parameter is added separately below.
            Update_Command = SQL_Builder.Build_Update_Command(TableName_, ColumnArr, ParameterArr, "(RowID = @RowID)")

            Update_Command.Connection = Me.Connection_
            Update_Command.Transaction = Me.Transaction_
            Update_Command.Parameters.AddWithValue("@RowID", RowID_)

            If Update_Command.ExecuteNonQuery > 0 Then
                Update_ = True
            End If

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Update_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Removes a single mapping by its RowID. Returns True only when a row was actually deleted; an
    ''' unknown RowID gives False with no error recorded.
    ''' </summary>
    Public Function Delete_( _
                        ByVal RowID_ As Long _
                        ) As Boolean

        Delete_ = False
        Dim Delete_Command As New SqlCommand
        Try

            ' The single-element arrays give SQL_Builder the RowID column and value to filter on.
            Dim ColumnArr As Object() = {RowID}
            Dim ParameterArr As Object() = {RowID_}

            Delete_Command = SQL_Builder.Build_Delete_Command(TableName_, ColumnArr, ParameterArr)

            Delete_Command.Connection = Me.Connection_
            Delete_Command.Transaction = Me.Transaction_

            If Delete_Command.ExecuteNonQuery > 0 Then
                Delete_ = True
            End If

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Delete_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Removes every mapping of one other-part row whose auto-doc account type belongs to the given
    ''' category. The filter has no company or financial year condition, so matching rows in every
    ''' company and year are removed.
    ''' </summary>
    Public Function Delete_(ByVal AC_Fix_AutoDocAccountTypeCategory_ID_ As Enums.AC_Fix_AutoDocAccountTypeCategory _
                            , ByVal OtherParts_RowID_ As Long _
                           ) As Boolean

        Delete_ = False
        Dim Delete_Command As New SqlCommand
        Try

            Dim SQL As String = ""
            SQL &= "DELETE FROM AC_AccountTree_ForOtherParts" & vbCrLf
            SQL &= "WHERE RowID IN(" & vbCrLf
            SQL &= "SELECT A.RowID" & vbCrLf
            SQL &= "FROM AC_AccountTree_ForOtherParts A" & vbCrLf
            ' Although this is a LEFT JOIN, the WHERE test on FADAT's category drops rows that
            ' have no matching account type, so those mappings are never deleted here.
            SQL &= "LEFT JOIN AC_Fix_AutoDocAccountType FADAT ON A.AC_Fix_AutoDocAccountType_ID = FADAT.RowID" & vbCrLf
            SQL &= "WHERE (FADAT.AC_Fix_AutoDocAccountTypeCategory_ID = @AC_Fix_AutoDocAccountTypeCategory_ID)" & vbCrLf
            SQL &= "AND (A.OtherParts_RowID = @OtherParts_RowID)" & vbCrLf
            SQL &= ")" & vbCrLf
            SQL &= vbCrLf

            With Delete_Command
                .Connection = Me.Connection_
                .Transaction = Me.Transaction_
                ' Allows up to 300 seconds, well above the command default, before the delete
                ' times out.
                .CommandTimeout = 300
                .CommandType = CommandType.Text

                .CommandText = SQL

                With .Parameters
                    .AddWithValue("@OtherParts_RowID", OtherParts_RowID_)
                    .AddWithValue("@AC_Fix_AutoDocAccountTypeCategory_ID", AC_Fix_AutoDocAccountTypeCategory_ID_)
                End With

                .ExecuteNonQuery()
            End With

            ' Unlike the RowID overload, this returns True whenever the statement runs without an
            ' exception, even if it deleted nothing.
            Delete_ = True

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Delete_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Filters on TR_BankAccount_ID, the current company, the current financial year and the
    ''' account type, not on RowID. It opens its own connection from PublicVariables.CnString and
    ''' returns the matching rows.
    ''' </summary>
    Public Function Select_By_RowID(ByVal TR_BankAccount_ID_ As Long, ByVal AC_Fix_AutoDocAccountType_ID_ As Enums.AC_Fix_AutoDocAccountType) As System.Data.DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CMD_ As New SqlCommand

        Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
        Dim AC_FinancialYear_ID_ As Integer = PublicVariables.CurrentFinancialYearInfo_.RowID

        Try
            CN_.Open()
            ' All four values are bound as parameters; company and year come from the session
            ' globals read above.
            Dim Where_ = "(TR_BankAccount_ID=@TR_BankAccount_ID) AND (GN_Company_ID=@GN_Company_ID) AND (AC_FinancialYear_ID=@AC_FinancialYear_ID) AND (AC_Fix_AutoDocAccountType_ID=@AC_Fix_AutoDocAccountType_ID) "
            CMD_ = SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
            CMD_.Connection = CN_

            With CMD_
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                .Parameters.AddWithValue("@AC_Fix_AutoDocAccountType_ID", AC_Fix_AutoDocAccountType_ID_)
            End With

            DA_.SelectCommand = CMD_
            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            CMD_.Dispose()
            DA_.Dispose()
            ' The connection is closed only if it reached the Open state, so a failed Open does
            ' not raise a second error here.
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        ' After an exception Fill has produced no table, so callers get an empty DataTable; only
        ' PublicVariables.Err_ distinguishes a failure from "no rows".
        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists every auto-doc account type in the given category, each with the account mapped for
    ''' this other-part row in the current company and year and the default account for that type.
    ''' Because both mappings are LEFT JOINs, a type with no mapping still appears with NULL mapping
    ''' columns; for example, a category of three types with one mapped yields three rows, two of
    ''' them with NULL AC_AccountTree_ForOtherParts_RowID and AC_AccountTree_ID.
    ''' </summary>
    Public Function Select_All( _
                                ByVal AC_Fix_AutoDocAccountTypeCategory_ID_ As Enums.AC_Fix_AutoDocAccountTypeCategory _
                                , ByVal OtherParts_RowID_ As Long _
                                , ByVal Where_ As String _
                                ) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(PublicVariables.CnString)
        Dim CMD_ As New SqlCommand

        Try
            Dim SQL As String = ""
            SQL &= "SELECT A.*" & vbCrLf
            ' The mapping RowID is aliased because A.* already contributes a RowID column from the
            ' type table.
            SQL &= ",ATFOP.RowID AS AC_AccountTree_ForOtherParts_RowID" & vbCrLf
            SQL &= ",ATFOP.AC_AccountTree_ID" & vbCrLf
            ' The _C and _N suffixes hold the account's full code and full name for display next
            ' to the id.
            SQL &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            SQL &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            SQL &= vbCrLf
            SQL &= ",ATFOPDV.AC_AccountTree_ID AS Default_AC_AccountTree_ID" & vbCrLf
            SQL &= ",ATDV.FullRowCode AS Default_AC_AccountTree_ID_C" & vbCrLf
            SQL &= ",ATDV.FullRowName AS Default_AC_AccountTree_ID_N" & vbCrLf
            SQL &= vbCrLf
            SQL &= "FROM AC_Fix_AutoDocAccountType A" & vbCrLf
            SQL &= "LEFT JOIN AC_AccountTree_ForOtherParts ATFOP ON ATFOP.GN_Company_ID = @GN_Company_ID AND ATFOP.AC_FinancialYear_ID = @AC_FinancialYear_ID" & vbCrLf
            SQL &= "	     AND ATFOP.AC_Fix_AutoDocAccountType_ID = A.RowID AND ATFOP.OtherParts_RowID = @OtherParts_RowID" & vbCrLf
            SQL &= "LEFT JOIN AC_AccountTree AT ON ATFOP.AC_AccountTree_ID = AT.RowID " & vbCrLf
            SQL &= vbCrLf
            ' Defaults match only on company, year and type, not on OtherParts_RowID, so every
            ' other-part row sees the same default for a given type.
            SQL &= "LEFT JOIN AC_AccountTree_ForOtherPartsDefaultValues ATFOPDV ON ATFOPDV.GN_Company_ID = @GN_Company_ID AND ATFOPDV.AC_FinancialYear_ID = @AC_FinancialYear_ID" & vbCrLf
            SQL &= "	     AND ATFOPDV.AC_Fix_AutoDocAccountType_ID = A.RowID " & vbCrLf
            SQL &= "LEFT JOIN AC_AccountTree ATDV ON ATFOPDV.AC_AccountTree_ID = ATDV.RowID " & vbCrLf
            SQL &= vbCrLf
            SQL &= "WHERE (A.AC_Fix_AutoDocAccountTypeCategory_ID = @AC_Fix_AutoDocAccountTypeCategory_ID)" & vbCrLf
            SQL &= vbCrLf
            SQL &= vbCrLf

            ' Wrapping the query as subquery Q lets the caller's Where_ filter on computed aliases
            ' such as AC_AccountTree_ID_N or Default_AC_AccountTree_ID.
            Dim SqlStr As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on writers' locks, so it may
            ' see rows from transactions that are not yet committed.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            SqlStr &= "(" & SQL & ")Q" & vbCrLf
            ' WHERE (1=1) lets Where_ be empty or start with AND; the text is appended as-is, so
            ' it must be valid SQL that refers to Q's columns.
            SqlStr &= "WHERE (1=1) " & vbCrLf
            SqlStr &= Where_ & vbCrLf
            SqlStr &= vbCrLf

            CN_.Open()
            CMD_.Connection = CN_

            With CMD_
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                    .AddWithValue("@AC_Fix_AutoDocAccountTypeCategory_ID", AC_Fix_AutoDocAccountTypeCategory_ID_)
                    .AddWithValue("@OtherParts_RowID", OtherParts_RowID_)
                End With
            End With

            DA_.SelectCommand = CMD_
            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            CMD_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)
    End Function

    ''' <summary>
    ''' Finds the RowID of the mapping for one type and other-part row in the current company and
    ''' year. Returns -1 when nothing matches or when an error occurs; if several rows match,
    ''' ExecuteScalar yields only the first row's value.
    ''' </summary>
    Public Function Get_RowID( _
                             ByVal AC_Fix_AutoDocAccountType_ID_ As Integer _
                            , ByVal OtherParts_RowID_ As Long _
                           ) As Long

        Get_RowID = -1

        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CMD_ As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            ' Reads uncommitted data, like the other lookups, so it can see another session's
            ' pending insert.
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT A.RowID " & vbCrLf
            SQL &= "FROM AC_AccountTree_ForOtherParts A"
            SQL &= vbCrLf
            SQL &= "WHERE (A.AC_Fix_AutoDocAccountType_ID = @AC_Fix_AutoDocAccountType_ID)" & vbCrLf
            SQL &= "AND (A.OtherParts_RowID = @OtherParts_RowID)" & vbCrLf
            SQL &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= vbCrLf

            CN_.Open()

            With CMD_
                .Connection = CN_
                .CommandType = CommandType.Text
                .CommandText = SQL
                .Parameters.AddWithValue("@AC_Fix_AutoDocAccountType_ID", AC_Fix_AutoDocAccountType_ID_)
                .Parameters.AddWithValue("@OtherParts_RowID", OtherParts_RowID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                ' ExecuteScalar returns Nothing when no row matches; GetNumericValue is given -1
                ' as the fallback, and the result is converted to Long.
                Get_RowID = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            ' The command is released by dropping the reference rather than by Dispose; the
            ' connection is closed if it is open.
            CMD_ = Nothing
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the account id mapped for one type and other-part row in the current company and
    ''' year, using the same filter as Get_RowID. -1 is both the no-match result and the error
    ''' result, which matches the -1 that Insert_ and Update_ store as NULL.
    ''' </summary>
    Public Function Get_AC_AccountTree_ID( _
                                         ByVal AC_Fix_AutoDocAccountType_ID_ As Integer _
                                        , ByVal OtherParts_RowID_ As Long _
                                       ) As Long

        Get_AC_AccountTree_ID = -1

        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CMD_ As New SqlClient.SqlCommand
        Try
            Dim SQL As String = ""
            SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL &= "SELECT A.AC_AccountTree_ID " & vbCrLf
            SQL &= "FROM AC_AccountTree_ForOtherParts A"
            SQL &= vbCrLf
            SQL &= "WHERE (A.AC_Fix_AutoDocAccountType_ID = @AC_Fix_AutoDocAccountType_ID)" & vbCrLf
            SQL &= "AND (A.OtherParts_RowID = @OtherParts_RowID)" & vbCrLf
            SQL &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            SQL &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= vbCrLf

            CN_.Open()

            With CMD_
                .Connection = CN_
                .CommandType = CommandType.Text
                .CommandText = SQL
                .Parameters.AddWithValue("@AC_Fix_AutoDocAccountType_ID", AC_Fix_AutoDocAccountType_ID_)
                .Parameters.AddWithValue("@OtherParts_RowID", OtherParts_RowID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                ' The same -1 fallback is passed to GetNumericValue when the row is missing.
                Get_AC_AccountTree_ID = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_AC_AccountTree_ID"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_AC_AccountTree_ID"
        Finally
            CMD_ = Nothing
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads all mappings of an explicitly given company and financial year, not the session's,
    ''' together with the account code and name. Rows with a NULL account are excluded, so only
    ''' mappings that actually point at an account are returned.
    ''' </summary>
    Public Function Select_For_Copy_To_New_FinancialYear( _
                           ByVal GN_Company_ID_ As Long _
                           , ByVal AC_FinancialYear_ID_ As Long _
                           , ByVal Where_ As String _
                           ) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(PublicVariables.CnString)
        Dim CMD_ As New SqlCommand

        Try
            Dim SQL As String = ""
            SQL &= "SELECT A.*" & vbCrLf
            SQL &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            SQL &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            SQL &= "FROM AC_AccountTree_ForOtherParts A" & vbCrLf
            SQL &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID " & vbCrLf
            SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            SQL &= "AND (A.AC_AccountTree_ID IS NOT NULL)" & vbCrLf
            SQL &= vbCrLf

            ' Same wrapping as Select_All: the caller's Where_ is appended after WHERE (1=1) and
            ' can filter on the aliased account columns.
            Dim SqlStr As String = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            SqlStr &= "(" & SQL & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            SqlStr &= Where_ & vbCrLf
            SqlStr &= vbCrLf

            CN_.Open()
            CMD_.Connection = CN_

            With CMD_
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                With .Parameters
                    ' Company and year are bound from the parameters, which are declared as Long
                    ' here even though the write methods stamp them as Integer.
                    .AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                End With
            End With

            DA_.SelectCommand = CMD_
            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_For_Copy_To_New_FinancialYear"
        Catch ex As Exception
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_For_Copy_To_New_FinancialYear"
        Finally
            CMD_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        ' As in the other selects, an error leaves DS_ without tables and an empty DataTable is
        ' returned.
        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)
    End Function

End Class
End Namespace
