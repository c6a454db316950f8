Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary

Namespace Accounting
''' <summary>
''' Each instance holds one connection and transaction pair for writes. The read methods open their
''' own short-lived connections from CnString. Most calls take company and financial year from
''' CurrentCompanyInfo_ and CurrentFinancialYearInfo_, so rows are scoped to whichever company and
''' year are current at call time.
''' </summary>
Public Class AC_AccountTree_ForOtherPartsDefaultValues
#Region "Base"
    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each method appends its own name so a recorded error shows which
    ''' routine set it.
    ''' </summary>
    Private Const ClassFullName_ As String = "Accounting.Accounting.AC_AccountTree_ForOtherPartsDefaultValues."
    '******************* TableInfo
    Public Const TableName_ As String = "AC_AccountTree_ForOtherPartsDefaultValues"
    '******************* ColumnNames
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Together with AC_FinancialYear_ID this column scopes every row; Insert_ fills both from the
    ''' current company and year instead of taking them as arguments.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
    Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
    ''' <summary>
    ''' Holds the AC_Fix_AutoDocAccountType value the row supplies a default account for; Get_RowID
    ''' looks rows up by this value within the current company and year.
    ''' </summary>
    Public Const AC_Fix_AutoDocAccountType_ID As String = "AC_Fix_AutoDocAccountType_ID"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Update_ asks for this counter to go up by one on each update; Insert_ does not set it.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Insert_, Update_ and Delete_ attach this to their commands, so it has to belong to
    ''' Connection_; a mismatch makes execution fail, and the failure is only recorded in Err_.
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
    ''' Only the write methods use this, and none of them opens it, so it must already be open when
    ''' they run.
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

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; the select and lookup methods still work,
    ''' but the write methods need Connection set first.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one default-account row for the current company, year and user, stamped with the Farsi
    ''' date and formatted time. Returns True only when the insert affected at least one row.
    ''' Failures are not thrown: they are recorded in Err_ and the result stays False.
    ''' </summary>
    Public Function Insert_(ByVal AC_Fix_AutoDocAccountType_ID_ As AC_Fix_AutoDocAccountType _
                           , ByVal AC_AccountTree_ID_ As Object _
                           ) As Boolean
        Insert_ = False
        Dim myComm As New SqlCommand
        Try
            ' -1 means no account and is swapped for DBNull so the column is written as NULL;
            ' passing -1 stores NULL while passing 42 stores 42.
            If AC_AccountTree_ID_ = -1 Then AC_AccountTree_ID_ = DBNull.Value
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim AC_FinancialYear_ID_ As Integer = CurrentFinancialYearInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.MyFormatTime
            ' Fields and Values are matched by position, so a column added to one array must go at
            ' the same index in the other.
            Dim Fields() As Object = {GN_Company_ID, AC_FinancialYear_ID, AC_Fix_AutoDocAccountType_ID, AC_AccountTree_ID, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values() As Object = {GN_Company_ID_, AC_FinancialYear_ID_, AC_Fix_AutoDocAccountType_ID_, AC_AccountTree_ID_, InsertedBy_, FDateInsert_, FTimeInsert_}
            myComm = SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)
            myComm.Connection = Connection_
            myComm.Transaction = Transaction_
            ' ExecuteNonQuery returns the affected row count; zero leaves the result False.
            If myComm.ExecuteNonQuery() > 0 Then Insert_ = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes whichever command myComm holds at this point: the one SQL_Builder built, or
            ' the initial empty one if building threw.
            myComm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes only the account of the row with RowID_, plus the update audit columns; company,
    ''' year and account type stay as inserted. Like Insert_, it returns True when at least one row
    ''' changed and records failures in Err_ instead of throwing.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                           , ByVal AC_AccountTree_ID_ As Object _
                           ) As Boolean
        Update_ = False
        Dim myComm As New SqlCommand
        Try
            ' Same -1 to NULL rule as Insert_, so an update can clear a row's account.
            If AC_AccountTree_ID_ = -1 Then AC_AccountTree_ID_ = DBNull.Value
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.MyFormatTime
            ' Each of these two values is the marker text followed by an SQL expression rather
            ' than a literal: GETDATE() and the column's own value plus one. With the expression
            ' applied, a row at RowUpdateVersion 3 moves to 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim Fields() As Object = {AC_AccountTree_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values() As Object = {AC_AccountTree_ID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The WHERE text refers to @RowID, which is only added to the command after building;
            ' the command must not run without it.
            myComm = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            myComm.Connection = Connection_
            myComm.Transaction = Transaction_
            ' RowID_ goes in as a parameter, so a RowID that matches nothing updates zero rows and
            ' the method returns False.
            myComm.Parameters.AddWithValue("@RowID", RowID_)
            If myComm.ExecuteNonQuery() > 0 Then Update_ = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            myComm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by RowID alone, without checking company or year. Returns True when a row was
    ''' removed, and False when none matched or an error was recorded in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim myComm As New SqlCommand
        Try
            ' The single match column goes to SQL_Builder as parallel arrays, the same shape
            ' Insert_ uses.
            Dim Fields() As Object = {RowID}
            Dim Values() As Object = {RowID_}
            myComm = SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
            myComm.Connection = Connection_
            myComm.Transaction = Transaction_
            If myComm.ExecuteNonQuery() > 0 Then Delete_ = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            myComm.Dispose()
        End Try
    End Function

    '*************************** Select Functions
    Public Function Select_By_RowID(ByVal TR_BankAccount_ID_ As Long _
                                   , ByVal AC_Fix_AutoDocAccountType_ID_ As AC_Fix_AutoDocAccountType _
                                   ) As DataTable
        ' Returns all columns of the rows matching the given TR_BankAccount_ID_ value and account
        ' type within the current company and year. It reads through a connection opened just for
        ' this call, apart from Connection_ and Transaction_. Unlike the write methods, it records
        ' errors in Err_ and then rethrows them to the caller.
        Dim myDS As New DataSet
        Dim myDA As New SqlDataAdapter
        Dim Connection As New SqlConnection(CnString)
        Dim myComm As New SqlCommand
        Try
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim AC_FinancialYear_ID_ As Integer = CurrentFinancialYearInfo_.RowID
            Connection.Open()
            ' Every filter value is a parameter; the four names here must match the AddWithValue
            ' calls below one for one.
            Dim Where_ As String = "(TR_BankAccount_ID=@TR_BankAccount_ID) " & _
                                   "AND (GN_Company_ID=@GN_Company_ID) " & _
                                   "AND (AC_FinancialYear_ID=@AC_FinancialYear_ID) " & _
                                   "AND (AC_Fix_AutoDocAccountType_ID=@AC_Fix_AutoDocAccountType_ID) "
            myComm = SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
            myComm.Connection = Connection
            With myComm
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                ' The enum's underlying number is what the column is compared with.
                .Parameters.AddWithValue("@AC_Fix_AutoDocAccountType_ID", AC_Fix_AutoDocAccountType_ID_)
            End With
            myDA.SelectCommand = myComm
            myDA.Fill(myDS)
        Catch ex As SqlException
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
            myComm.Dispose()
            myDA.Dispose()
            ' The connection is created by this method, so it is closed here on every path,
            ' including when the exception is rethrown.
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        ' Reached only when Fill did not throw; Fill with a SELECT adds a table even when nothing
        ' matches, so no match gives an empty DataTable rather than an error.
        Return myDS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists every account type in the given category, each with the account mapped to it for
    ''' OtherParts_RowID_ in the current company and year, read from AC_AccountTree_ForOtherParts.
    ''' Where_ is appended as raw SQL after the outer WHERE (1=1). It must therefore be empty or
    ''' start with a connective such as AND, and it can use any column of the inner query by name.
    ''' </summary>
    Public Function Select_All( _
                              ByVal AC_Fix_AutoDocAccountTypeCategory_ID_ As AC_Fix_AutoDocAccountTypeCategory _
                              , ByVal OtherParts_RowID_ As Long _
                              , ByVal Where_ As String _
                              ) As DataTable
        Dim myDS As New DataSet
        Dim myDA As New SqlDataAdapter
        Dim Connection As New SqlConnection(CnString)
        Dim myComm As New SqlCommand
        Try
            Dim mySelectQuery As String = ""
            mySelectQuery &= "SELECT A.*" & vbCrLf
            mySelectQuery &= ",ATFOP.RowID AS AC_AccountTree_ForOtherParts_RowID" & vbCrLf
            mySelectQuery &= ",ATFOP.AC_AccountTree_ID" & vbCrLf
            mySelectQuery &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            mySelectQuery &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            mySelectQuery &= "FROM AC_Fix_AutoDocAccountType A" & vbCrLf
            ' Company, year and OtherParts_RowID sit in the join condition, not the WHERE, so
            ' types without a mapping still appear with NULL in the ATFOP and AT columns. For
            ' example, a category with five types and two mappings gives five rows, three of them
            ' with NULL accounts.
            mySelectQuery &= "LEFT JOIN AC_AccountTree_ForOtherParts ATFOP ON ATFOP.GN_Company_ID = @GN_Company_ID AND ATFOP.AC_FinancialYear_ID = @AC_FinancialYear_ID" & vbCrLf
            mySelectQuery &= "	     AND ATFOP.AC_Fix_AutoDocAccountType_ID = A.RowID AND ATFOP.OtherParts_RowID = @OtherParts_RowID" & vbCrLf
            ' This second LEFT JOIN supplies the account's full code and name as the _C and _N
            ' columns, which are NULL whenever ATFOP.AC_AccountTree_ID is NULL.
            mySelectQuery &= "LEFT JOIN AC_AccountTree AT ON ATFOP.AC_AccountTree_ID = AT.RowID " & vbCrLf
            mySelectQuery &= "WHERE (A.AC_Fix_AutoDocAccountTypeCategory_ID = @AC_Fix_AutoDocAccountTypeCategory_ID)" & vbCrLf
            mySelectQuery &= "" & vbCrLf
            mySelectQuery &= "" & vbCrLf
            Dim Str_Where As String = ""
            ' Reads on this connection run at READ UNCOMMITTED, so rows written by transactions
            ' not yet committed can appear in the result.
            Str_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Where &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ filter on aliased columns such as
            ' AC_AccountTree_ID_C by name.
            Str_Where &= "(" & mySelectQuery & ")Q" & vbCrLf
            Str_Where &= "WHERE (1=1) " & vbCrLf
            Str_Where &= "" & Where_ & vbCrLf
            Str_Where &= "" & vbCrLf

            Connection.Open()
            myComm.Connection = Connection
            myComm.CommandType = CommandType.Text
            myComm.CommandText = Str_Where

            With myComm
                ' These four parameters are the only @ names supplied, so a Where_ that uses any
                ' other @ name has no value for it.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@AC_Fix_AutoDocAccountTypeCategory_ID", AC_Fix_AutoDocAccountTypeCategory_ID_)
                .Parameters.AddWithValue("@OtherParts_RowID", OtherParts_RowID_)
            End With

            myDA.SelectCommand = myComm
            myDA.Fill(myDS)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            myComm.Dispose()
            myDA.Dispose()
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        ' As in Select_By_RowID, this is reached only after a successful Fill, so table 0 exists
        ' even when empty.
        Return myDS.Tables(0)
    End Function

    ''' <summary>
    ''' Finds the RowID of the default-value row for the given account type in the current company
    ''' and year, or returns -1. Errors are recorded in Err_ and not rethrown, so -1 also comes back
    ''' when the query fails.
    ''' </summary>
    Public Function Get_RowID( _
                             ByVal AC_Fix_AutoDocAccountType_ID_ As Integer _
                             ) As Long
        Dim RowID As Long = -1
        Dim myCn As New SqlConnection(CnString)
        Dim myComm As New SqlCommand
        Try
            Dim Str_Where As String = ""
            Str_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Where &= "SELECT A.RowID " & vbCrLf
            Str_Where &= "FROM AC_AccountTree_ForOtherPartsDefaultValues A" & vbCrLf
            ' There is no ORDER BY; if several rows matched, ExecuteScalar would take the RowID
            ' from whichever row the server returns first.
            Str_Where &= "WHERE (A.AC_Fix_AutoDocAccountType_ID = @AC_Fix_AutoDocAccountType_ID)" & vbCrLf
            Str_Where &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Str_Where &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Where &= "" & vbCrLf

            myCn.Open()
            myComm.Connection = myCn
            myComm.CommandType = CommandType.Text
            myComm.CommandText = Str_Where

            With myComm
                .Parameters.AddWithValue("@AC_Fix_AutoDocAccountType_ID", AC_Fix_AutoDocAccountType_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                ' ExecuteScalar gives the first column of the first row, or Nothing when no row
                ' matches; -1D is handed to GetNumericValue as the fallback for that case.
                RowID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue( _
                         myComm.ExecuteScalar(), -1D)
            End With
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            myComm = Nothing
            ' The connection opened above is closed on every path, so it is never left open after
            ' the lookup.
            If myCn.State = ConnectionState.Open Then myCn.Close()
        End Try
        Return RowID
    End Function

    ''' <summary>
    ''' Works like Get_RowID, but also matches OtherParts_RowID_ and returns that row's
    ''' AC_AccountTree_ID. It returns -1 when no row matches, and also when the query throws,
    ''' because the catch blocks only record the error.
    ''' </summary>
    Public Function Get_AC_AccountTree_ID( _
                             ByVal AC_Fix_AutoDocAccountType_ID_ As Integer _
                             , ByVal OtherParts_RowID_ As Long _
                             ) As Long
        Dim RowID As Long = -1
        Dim myCn As New SqlConnection(CnString)
        Dim myComm As New SqlCommand
        Try
            Dim Str_Where As String = ""
            Str_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Where &= "SELECT A.AC_AccountTree_ID " & vbCrLf
            Str_Where &= "FROM AC_AccountTree_ForOtherPartsDefaultValues A" & vbCrLf
            Str_Where &= "WHERE (A.AC_Fix_AutoDocAccountType_ID = @AC_Fix_AutoDocAccountType_ID)" & vbCrLf
            Str_Where &= "AND (A.OtherParts_RowID = @OtherParts_RowID)" & vbCrLf
            Str_Where &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            Str_Where &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Where &= "" & vbCrLf

            myCn.Open()
            myComm.Connection = myCn
            myComm.CommandType = CommandType.Text
            myComm.CommandText = Str_Where

            With myComm
                .Parameters.AddWithValue("@AC_Fix_AutoDocAccountType_ID", AC_Fix_AutoDocAccountType_ID_)
                .Parameters.AddWithValue("@OtherParts_RowID", OtherParts_RowID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                ' Only the first row's account id is used, with -1D as the fallback when no row
                ' comes back.
                RowID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue( _
                         myComm.ExecuteScalar(), -1D)
            End With
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            myComm = Nothing
            ' Closes the per-call connection on every path, as in Get_RowID.
            If myCn.State = ConnectionState.Open Then myCn.Close()
        End Try
        Return RowID
    End Function

#End Region

    ''' <summary>
    ''' Reads the default-value rows of a company and financial year passed in by the caller,
    ''' keeping only rows that have an account set; each row carries the account's full code and
    ''' name. Where_ follows the same raw-SQL rule as in Select_All.
    ''' </summary>
    Public Function Select_For_Copy_To_New_FinancialYear(ByVal GN_Company_ID_ As Long _
                                                        , ByVal AC_FinancialYear_ID_ As Long _
                                                        , ByVal Where_ As String _
                                                        ) As DataTable
        Dim myDS As New DataSet
        Dim myDA As New SqlDataAdapter
        Dim Connection As New SqlConnection(CnString)
        Dim myComm As New SqlCommand
        Try
            Dim mySelectQuery As String = ""
            mySelectQuery &= "SELECT A.*" & vbCrLf
            mySelectQuery &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            mySelectQuery &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            mySelectQuery &= "FROM AC_AccountTree_ForOtherPartsDefaultValues A" & vbCrLf
            ' The LEFT JOIN keeps a row even if its account id has no matching AC_AccountTree row;
            ' code and name then come back NULL.
            mySelectQuery &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID " & vbCrLf
            mySelectQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            mySelectQuery &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' Rows with a NULL account are left out, so only defaults that point to an account are
            ' returned for copying.
            mySelectQuery &= "AND (A.AC_AccountTree_ID IS NOT NULL)" & vbCrLf
            mySelectQuery &= "" & vbCrLf
            Dim Str_Where As String = ""
            Str_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Where &= "SELECT * FROM " & vbCrLf
            Str_Where &= "(" & mySelectQuery & ")Q" & vbCrLf
            Str_Where &= "WHERE (1=1) " & vbCrLf
            Str_Where &= "" & Where_ & vbCrLf
            Str_Where &= "" & vbCrLf

            Connection.Open()
            myComm.Connection = Connection
            myComm.CommandType = CommandType.Text
            myComm.CommandText = Str_Where

            With myComm
                ' Both values come from the arguments, so this read does not depend on
                ' CurrentCompanyInfo_ or CurrentFinancialYearInfo_.
                .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
            End With

            myDA.SelectCommand = myComm
            myDA.Fill(myDS)
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_For_Copy_To_New_FinancialYear"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_For_Copy_To_New_FinancialYear"
            Throw
        Finally
            myComm.Dispose()
            myDA.Dispose()
            ' The connection belongs to this call and is closed on every path, including after a
            ' rethrow.
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
        ' Table 0 holds the single result set; an empty result gives an empty table.
        Return myDS.Tables(0)
    End Function

End Class

End Namespace
