Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace CRM
''' <summary>
''' Reads and writes rows of the CR_TicketCategoryType table, keeping each row tied to the current
''' company and stamping it with user, date and time audit columns. Insert_, Update_,
''' Update_SortIndex and Delete_ run on the caller's Connection_ and Transaction_, so these must be
''' set through the first constructor or the properties before any write, and the caller decides
''' when to commit. The select and check methods instead open their own connection from CnString and
''' dispose of it themselves, so they run outside that transaction. No method lets an exception
''' escape: each one records the error in the shared Err_ object and returns False, an empty
''' DataTable or a default value, so callers must test the result and read Err_. Get_New_SortIndex
''' and IsUnique_RowName help prepare input for inserts and updates, while CanEdit and CanDelete
''' confirm that a row still exists before an edit or delete.
''' </summary>
Public Class CR_TicketCategoryType

    ''' <summary>
    ''' Prefix for ErrRutine, so a recorded error names this class and the failing method.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TicketCategoryType."

#Region "Ctor"

    ''' <summary>
    ''' Both arguments are stored as given; every write method later attaches them to its command.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, so both must be set through the properties
    ''' before any write method is called; the select and check methods do not use them.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Header  "

    ''' <summary>
    ''' Table name given to the SQL builders, and also the name of the empty DataTable that the
    ''' select methods return when a query fails.
    ''' </summary>
    Public Const TableName_ As String = "CR_TicketCategoryType"

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlTransaction

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection

#End Region

#Region "Columns"

    ''' <summary>
    ''' Column-name constants, used as the column lists passed to the WelmeviaSQL builders and as
    ''' the parameter targets of the queries below.
    ''' </summary>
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

#End Region

#Region " Insert Command "

    ''' <summary>
    ''' IsActive and RowUpdateVersion are not written here, so a new row gets whatever the table
    ''' supplies for them.
    ''' </summary>
    Public Function Insert_( _
                            ByVal RowName_ As String _
                            , ByVal RowNameEn_ As String _
                            , ByVal SortIndex_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String _
                            ) As Boolean

        ' Stays False unless ExecuteNonQuery completes, so a False return means Err_ holds the
        ' reason.
        Dim Result As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            ' The company and the inserting user come from the current session rather than from
            ' arguments, so a row always belongs to the logged-in company.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Cols and Values are matched by position; adding a column means adding its value at
            ' the same index in both arrays.
            Dim Cols() As Object = {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim Values() As Object = {GN_Company_ID_, RowName_, RowNameEn_, SortIndex_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
            ' The builder returns a new command, which replaces the one created above; Finally
            ' disposes whichever command Cmd holds at that point.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Cols, Values)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.ExecuteNonQuery()

            Result = True

        Catch ex As SqlException

            ' Err.Number is the Visual Basic error number set when the exception is caught, joined
            ' with the SqlException's ErrorCode, for example "5/-2146232060".
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally

            Cmd.Dispose()

        End Try

        Return Result

    End Function

#End Region

#Region "Update Command"

    ''' <summary>
    ''' Returns True whenever the statement runs without error, even if no row has RowID_, because
    ''' the row count from ExecuteNonQuery is ignored.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal RowName_ As String _
                            , ByVal RowNameEn_ As String _
                            , ByVal SortIndex_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal IsActive_ As Boolean _
                            ) As Boolean

        Dim Result As Boolean = False
        Dim Cmd As New SqlCommand
        Try

            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other values, this one is an SQL expression prefixed with Sql_Keyword
            ' rather than a literal, so the server's GETDATE() is written instead of a client-side
            ' value.
            Dim UpdateServerDateTime_ As String = "" & Sql_Keyword & " GETDATE() "
            ' Increments the stored counter on the server, so a row at version 3 becomes 4 after
            ' this update.
            Dim RowUpdateVersion_ As String = "" & Sql_Keyword & " (RowUpdateVersion + 1) "

            Dim Cols() As Object = {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The filter matches RowID alone and does not test GN_Company_ID; @RowID is added
            ' below, after the builder has produced the command.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Cols, Values, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            Result = True

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally

            Cmd.Dispose()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Changes only SortIndex, leaving the audit columns and RowUpdateVersion as they are, which
    ''' suits bulk renumbering driven by Select_RowIDsFor_RenumberSortIndex.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long _
                                    , ByVal SortIndex_ As Decimal _
                                    ) As Boolean

        Dim Result As Boolean = False
        Dim Cmd As New SqlCommand
        Try

            Dim Cols() As Object = {SortIndex}
            Dim Values() As Object = {SortIndex_}
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Cols, Values, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()

            Result = True

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With

        Finally

            Cmd.Dispose()

        End Try

        Return Result

    End Function

#End Region

#Region "Delete Function"

    ''' <summary>
    ''' The RowID column and value pair is the only criterion handed to the delete builder, so at
    ''' most the row with that ID is targeted, whatever its company.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Result As Boolean = False
        Dim Cmd As New SqlCommand
        Try

            Dim Cols() As Object = {RowID}
            Dim Values() As Object = {RowID_}
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Cols, Values)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()

            Result = True

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally

            Cmd.Dispose()

        End Try

        Return Result

    End Function

#End Region

#Region "Select By RowID"

    ''' <summary>
    ''' The query matches RowID only and is not limited to the current company.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Dataset As New DataSet
        Dim Mydataadapter As New SqlDataAdapter
        ' Runs on its own connection, so it cannot see uncommitted changes made through
        ' Transaction_ unless the server's isolation allows it.
        Dim cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            cn.Open()
            Cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Mydataadapter.SelectCommand = Cmd
            Mydataadapter.Fill(Dataset)

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Finally
            Cmd.Dispose()
            Mydataadapter.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        ' If Fill never ran because of an error, the DataSet has no tables and an empty table
        ' named after TableName_ is returned, so callers can always read .Rows.
        If Dataset.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return Dataset.Tables(0)

    End Function

#End Region

#Region "Select All"

    ''' <summary>
    ''' Where_ is appended raw after "WHERE (1=1)" and so must begin with AND or OR, and SortFileds_
    ''' is appended raw after ORDER BY; both may use the columns of A plus InsertedBy_N and
    ''' UpdatedBy_N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal [Where_] As String, ByVal SortFileds_ As String) As DataTable

        Dim Dataset As New DataSet
        Dim Mydataadapter As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try

            Dim WhereClause As String = ""
            ' Enums.IsActive.All adds no filter, Yes keeps rows with IsActive=1, and No keeps rows
            ' with IsActive=0.
            Select Case IsActive_
                Case Enums.IsActive.All : WhereClause = ""
                Case Enums.IsActive.Yes : WhereClause = "and (A.IsActive=1)"
                Case Enums.IsActive.No : WhereClause = "and (A.IsActive=0)"
            End Select

            '------------
            Dim Str_Select As String = ""
            Str_Select &= "SELECT A.*" & vbCrLf
            Str_Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            '------------
            Dim Str_From As String = ""
            Str_From &= "FROM CR_TicketCategoryType A " & vbCrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy matches no user; the name column
            ' is then NULL.
            Str_From &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_From &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            '------------
            Dim Str_Where As String = ""
            Str_Where &= "WHERE (1=1)" & vbCrLf
            Str_Where &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Where &= WhereClause & vbCrLf

            '------------
            Dim Str_Select_Main As String = ""
            ' READ UNCOMMITTED lets the read proceed without waiting on locks held by other
            ' transactions, at the cost of possibly seeing rows they have not committed.
            Str_Select_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select_Main &= "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as Q so the caller's Where_ and ORDER BY can refer to the
            ' alias columns InsertedBy_N and UpdatedBy_N.
            Str_Select_Main &= "(" & Str_Select & Str_From & Str_Where & ")Q" & vbCrLf
            Str_Select_Main &= "WHERE (1=1) " & vbCrLf
            Str_Select_Main &= [Where_] & vbCrLf

            ' A whitespace-only SortFileds_ falls back to SortIndex ascending; a Nothing value
            ' throws here, and the handler then returns an empty table.
            If SortFileds_.Trim.Length > 0 Then
                Str_Select_Main &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str_Select_Main &= "ORDER BY SortIndex ASC" & vbCrLf
            End If

            Str_Select_Main &= vbCrLf
            '------------

            cn.Open()
            Cmd.Connection = cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Select_Main
            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Mydataadapter.SelectCommand = Cmd
            Mydataadapter.Fill(Dataset)

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Finally
            Cmd.Dispose()
            Mydataadapter.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        If Dataset.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return Dataset.Tables(0)

    End Function

    ''' <summary>
    ''' Same filtering and ordering rules as Select_All, but Q exposes only RowID and SortIndex, so
    ''' Where_ and SortFileds_ may refer to those two columns only.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal [Where_] As String, ByVal SortFileds_ As String) As DataTable

        Dim Dataset As New DataSet
        Dim Mydataadapter As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try

            Dim WhereClause As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : WhereClause = ""
                Case Enums.IsActive.Yes : WhereClause = "and (A.IsActive=1)"
                Case Enums.IsActive.No : WhereClause = "and (A.IsActive=0)"
            End Select

            '------------
            Dim Str_Select As String = ""
            Str_Select &= "SELECT A.RowID, A.SortIndex " & vbCrLf

            '------------
            Dim Str_From As String = ""
            Str_From &= "FROM CR_TicketCategoryType A " & vbCrLf
            ' These joins add no columns to the select list above.
            Str_From &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_From &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            '------------
            Dim Str_Where As String = ""
            Str_Where &= "WHERE (1=1)" & vbCrLf
            Str_Where &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Where &= WhereClause & vbCrLf

            '------------
            Dim Str_Select_Main As String = ""
            Str_Select_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select_Main &= "SELECT * FROM " & vbCrLf
            Str_Select_Main &= "(" & Str_Select & Str_From & Str_Where & ")Q" & vbCrLf
            Str_Select_Main &= "WHERE (1=1) " & vbCrLf
            Str_Select_Main &= [Where_] & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                Str_Select_Main &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str_Select_Main &= "ORDER BY SortIndex ASC" & vbCrLf
            End If

            Str_Select_Main &= vbCrLf
            '------------

            cn.Open()
            Cmd.Connection = cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Select_Main
            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Mydataadapter.SelectCommand = Cmd
            Mydataadapter.Fill(Dataset)

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                ' The error is recorded under the routine name "Select_RowIDs", not the full
                ' method name.
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With

        Finally
            Cmd.Dispose()
            Mydataadapter.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        If Dataset.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return Dataset.Tables(0)

    End Function

#End Region

#Region "Other Functions"

    ''' <summary>
    ''' Returns one more than the highest SortIndex in the current company; with an empty table
    ''' ISNULL turns the missing maximum into 0, so the result is 1, and with a maximum of 7 it is
    ''' 8.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal

        ' Starts at 1, so a failed query still yields 1; the value is held in a Long, so any
        ' fractional part of the maximum is rounded away before it is returned as Decimal.
        Dim Result As Long = 1
        Dim cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try

            '------------
            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            Str_Select &= "FROM CR_TicketCategoryType A" & vbCrLf
            Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select &= "" & vbCrLf

            '------------

            cn.Open()
            Cmd.Connection = cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Select
            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            ' ExecuteScalar's value is passed through GetNumericValue with 1 as the fallback.
            Result = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 1)

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With

        Finally
            Cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' True means no other row in the current company has this name in any of its three forms;
    ''' RowID_ excludes the row being edited, so a new name should be checked with an ID that
    ''' matches no row.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean

        ' Starts False, so a failed query reports the name as not unique.
        Dim Result As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            '------------
            Dim Str_Select As String = ""
            Str_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select &= "SELECT COUNT(*) " & vbCrLf
            Str_Select &= "FROM CR_TicketCategoryType A" & vbCrLf
            Str_Select &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The name is compared as entered and also after GetFarsi and GetArabic conversion, so
            ' spellings that differ only in the forms those helpers produce count as the same
            ' name.
            Str_Select &= "AND ((A.RowName = @RowName)" & vbCrLf
            Str_Select &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Str_Select &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Str_Select &= "AND (A.RowID <> @RowID)" & vbCrLf
            Str_Select &= "" & vbCrLf

            '------------

            cn.Open()
            Cmd.Connection = cn
            ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds before
            ' failing.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Select
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' Only a count of exactly zero makes the name unique.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)) = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With

        Finally
            Cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' True when the row still exists; the check runs outside any transaction and is not limited to
    ''' the current company.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result As Boolean = False
        ' Cleared first so that Err_ afterwards reflects only this check.
        Err_.ClearErr()

        ' A failed Select_By_RowID also returns an empty table, so a database error appears here
        ' as "not found", and the fixed message below overwrites the ErrDesc that the select
        ' recorded.
        If Not Select_By_RowID(RowID_).Rows.Count = 0 Then
            Result = True
        Else
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        End If

        '------------
        If Not Result And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with its own fixed message; no references from other tables
    ''' are checked before a delete.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result As Boolean = False
        ' Clears earlier errors so a failed check leaves only this method's message in Err_.
        Err_.ClearErr()

        If Not Select_By_RowID(RowID_).Rows.Count = 0 Then
            Result = True
        Else
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        End If

        '------------
        If Not Result And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return Result

    End Function

#End Region

End Class
End Namespace
