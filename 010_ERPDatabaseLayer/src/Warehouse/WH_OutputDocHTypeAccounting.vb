Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.Enums
Namespace Warehouse
''' <summary>
''' Stores, edits, deletes and reads rows of the WH_OutputDocHTypeAccounting table, keeping every
''' row tied to the current company and stamping who changed it and when. Insert_, Update_ and
''' Delete_ run on the caller's Connection and Transaction, passed to the constructor or set through
''' the properties, so the caller decides when the work commits. Select_By_RowID, Select_All and
''' IsUnique_RowName instead open their own connection from CnString and close it before returning.
''' All methods read shared state (CurrentCompanyInfo_, CurrentUserInfo_) and report failures
''' through Err_. The write methods and IsUnique_RowName then return False, while the two selects
''' rethrow the exception.
''' </summary>
Public Class WH_OutputDocHTypeAccounting
    ''' <summary>
    ''' Prefix joined to the method name to fill Err_.ErrRutine, so a logged error names the class
    ''' and the method it came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_OutputDocHTypeAccounting."
    Public Const TableName_ As String = "WH_OutputDocHTypeAccounting"
    ''' <summary>
    ''' These constants are real column names, used both in the builder's field lists and in
    ''' hand-written SQL text, so each value must match the table exactly.
    ''' </summary>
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
#Region "Properties"
    ''' <summary>
    ''' Attached to every insert, update and delete command. When it is not Nothing it must belong
    ''' to Connection_, or SqlClient refuses to run the command.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, so they must be set before any write call.
    ''' Otherwise ExecuteNonQuery throws, the error is logged and the write returns False.
    ''' </summary>
    Public Sub New()

    End Sub
    '===============================================
#Region "Insert_"
    '===============================================
    Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Stays False unless ExecuteNonQuery finishes without an exception, so a False result
        ' means Err_ holds the reason.
        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            ' The row is stamped with the current company and user from shared state rather than
            ' from arguments.
            Dim CurrentCompanyID_ As Integer = CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID

            Dim DateInsert_ As String = FarsiDate.strFarsiDate
            Dim TimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Names and values are parallel arrays matched by position, so both must change
            ' together. IsActive, the server time and RowUpdateVersion are not listed, so the
            ' table's own defaults decide them on insert.
            Dim FieldName_() As Object = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim FieldValue_() As Object = {CurrentCompanyID_, RowName_, RowDesc_, UniqueIdentifierValue_, CurrentUserID_, DateInsert_, TimeInsert_}
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldName_, FieldValue_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            ' Seconds. A slow write fails with a timeout error that is recorded in Err_.
            Cmd_.CommandTimeout = 300
            Cmd_.ExecuteNonQuery()
            Result_ = True
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            ' Combines the VB error number and the SqlException ErrorCode, giving "number/code" as
            ' one string.
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes whichever command the builder returned, on both success and failure.
            Cmd_.Dispose()
        End Try
        Return Result_
    End Function
#End Region 'Insert_
    '===============================================
#Region "Update_"
    '===============================================
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            ' No company value is written, so an update never moves a row to another company.
            Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID

            Dim DateUpdate_ As String = FarsiDate.strFarsiDate
            Dim TimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Not a date value: the text carries the SQL expression GETDATE(), marked for the
            ' builder, so the stamp should come from the server clock rather than the client.
            Dim UpdServerDT_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Also built from the column's current value in SQL. For example, a row at version 4
            ' becomes 5 after one update.
            Dim CurrentUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            Dim FieldName_() As Object = {RowName, IsActive, RowDesc, UpdatedBy, _
                    FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim FieldValue_() As Object = {RowName_, IsActive_, RowDesc_, CurrentUserID_, _
                    DateUpdate_, TimeUpdate_, UpdServerDT_, CurrentUpdateVersion_}
            ' The WHERE text only names @RowID. The parameter itself is added a few lines below,
            ' and without it the command fails with a missing-parameter error.
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName_, FieldValue_, "(" & RowID & " = @" & RowID & ")")
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            Cmd_.ExecuteNonQuery()
            Result_ = True
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd_.Dispose()
        End Try
        Return Result_
    End Function
#End Region 'Update_
    '===============================================
#Region "Delete_"
    '===============================================
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            ' The delete matches on RowID alone, with no company condition.
            Dim FieldName_() As Object = {RowID}
            Dim FieldValue_() As Object = {RowID_}
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldName_, FieldValue_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            Cmd_.ExecuteNonQuery()
            Result_ = True
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd_.Dispose()
        End Try
        Return Result_
    End Function
#End Region 'Delete_
    '===============================================
#Region "Select_By_RowID"
    '===============================================
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS_ As New DataSet
        Dim DataAdp_ As New SqlClient.SqlDataAdapter
        ' Reads use a separate connection from CnString, outside the caller's Transaction, so they
        ' do not see that transaction's pending writes through it.
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Cn_.Open()
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID=@" & RowID)
            Cmd_.Connection = Cn_
            ' A much longer timeout than the writes use: 2000 seconds.
            Cmd_.CommandTimeout = 2000
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            DataAdp_.SelectCommand = Cmd_
            DataAdp_.Fill(DS_)
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' The error is logged and then rethrown, so callers of the selects must catch it
            ' themselves.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            DataAdp_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        ' This is the first result set. If no row has that RowID it is an empty table, not
        ' Nothing.
        Return DS_.Tables(0)
    End Function
#End Region 'Select_By_RowID
    '===============================================
#Region "Select_All"
    '===============================================
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim DataAdp_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim IsActiveST_ As String = ""
            ' Each condition starts with "and" so it can be appended after the company filter
            ' below. Enums.IsActive.All, or any other value, adds no filter.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActiveST_ = ""
                Case Enums.IsActive.Yes
                    IsActiveST_ = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    IsActiveST_ = "and (A.IsActive=0)"
            End Select
            Dim SqlStr_ As String
            Dim Str0_ As String = ""
            Str0_ &= "SELECT A.*" & ControlChars.CrLf
            Str0_ &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
            Str0_ &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
            Str0_ &= "FROM " & TableName_ & " A " & ControlChars.CrLf
            Str0_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            Str0_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            ' The company filter sits inside the inner query, so a caller's Where_ cannot widen
            ' the result beyond the current company.
            Str0_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.CrLf
            Str0_ &= IsActiveST_ & ControlChars.CrLf
            Dim FromST_ As String = Str0_
            SqlStr_ = ""
            ' Lets the read go ahead without waiting on locks held by open transactions, at the
            ' cost of possibly returning uncommitted rows.
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            SqlStr_ &= "SELECT * FROM " & ControlChars.CrLf
            ' The inner query is wrapped as derived table Q so that Where_ and SortFileds_ can use
            ' the joined names InsertedBy_N and UpdatedBy_N like ordinary columns.
            SqlStr_ &= "(" & FromST_ & ")Q" & ControlChars.CrLf
            SqlStr_ &= "WHERE (1=1) " & ControlChars.CrLf
            ' Appended after "WHERE (1=1)", so a non-empty Where_ must begin with AND or OR, for
            ' example "AND RowName LIKE N'%a%'". An empty string adds nothing.
            SqlStr_ &= Where_ & ControlChars.CrLf
            ' SortFileds_ must not be Nothing: calling Trim on it would throw, and the error would
            ' be logged and rethrown. An empty or blank value leaves the rows unordered.
            If SortFileds_.Trim.Length > 0 Then
                SqlStr_ &= "ORDER BY " & SortFileds_ & ControlChars.CrLf
            End If
            SqlStr_ &= ControlChars.CrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlStr_
            Cmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            DataAdp_.SelectCommand = Cmd_
            DataAdp_.Fill(DS_)
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_.Dispose()
            DataAdp_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return DS_.Tables(0)
    End Function
#End Region 'Select_All
    '===============================================
#Region "IsUnique_RowName"
    '===============================================
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        ' Starts False and only becomes True when the count is zero, so any error makes the name
        ' look taken.
        Dim Unique_ As Boolean = False
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            SqlStr_ &= "SELECT COUNT(*) " & ControlChars.CrLf
            SqlStr_ &= "FROM " & TableName_ & " A" & ControlChars.CrLf
            SqlStr_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.CrLf
            ' A name counts as taken if it matches the given text, or either of the variants that
            ' Validating.GetFarsi and GetArabic return for it.
            SqlStr_ &= "AND ((A." & RowName & " = @" & RowName & ")" & ControlChars.CrLf
            SqlStr_ &= "OR (A." & RowName & " = @" & RowName & "_Farsi" & ")" & ControlChars.CrLf
            SqlStr_ &= "OR (A." & RowName & " = @" & RowName & "_Arabic" & "))" & ControlChars.CrLf
            ' Leaves out the row being edited. For example, renaming row 7 to a name that only row
            ' 7 has gives a count of 0 and returns True. For a new row, pass a RowID that no row
            ' has.
            SqlStr_ &= "AND (A." & RowID & " <> @" & RowID & ")" & ControlChars.CrLf
            SqlStr_ &= "" & ControlChars.CrLf

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlStr_
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & RowName, RowName_)
                .Parameters.AddWithValue("@" & RowName & "_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@" & RowName & "_Arabic", Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@" & RowID, RowID_)
                ' COUNT(*) comes back through Validating.GetNumericValue with 0 as its fallback,
                ' and only a count of 0 means unique.
                If CType(Validating.GetNumericValue(.ExecuteScalar, 0), Int64) = 0 Then
                    Unique_ = True
                Else
                    Unique_ = False
                End If
            End With
        Catch SqlExc As SqlClient.SqlException
            Err_.ErrDesc = SqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            ' The command is released by dropping the reference rather than calling Dispose, while
            ' the connection is closed if it is still open.
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Unique_
    End Function
#End Region 'IsUnique_RowName
End Class
End Namespace
