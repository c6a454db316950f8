Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Namespace CRM
''' <summary>
''' Reads and writes rows of the CR_CallOutcomeType table for the current company, which comes from
''' CurrentCompanyInfo_. Insert_, Update_, Update_SortIndex and Delete_ run on the Connection_ and
''' Transaction_ the caller supplies, so several writes can share one transaction. Select_By_RowID,
''' Select_All, Select_RowIDsFor_RenumberSortIndex, Get_New_SortIndex and IsUnique_RowName each open
''' their own connection from CnString, so they run outside that transaction. No method throws: each
''' catches its exception, records it in the shared Err_ object and returns False, an empty
''' DataTable or a default value. CanEdit and CanDelete call Select_By_RowID to check that the row
''' still exists.
''' </summary>
Public Class CR_CallOutcomeType
    ''' <summary>
    ''' Prefix for the routine name recorded in Err_.ErrRutine, so a logged error names both this
    ''' class and the method that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_CallOutcomeType."
    
    ''' <summary>
    ''' The table name and its column names. The write methods pass these constants as field names
    ''' to the SQL_Builder commands, so they must match the database columns exactly.
    ''' </summary>
    Public Const TableName_ As String = "CR_CallOutcomeType"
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
    ''' Set by the constructor or the properties and used only by the write methods; the connection
    ''' must already be open when one of them runs.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property
    
    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Me.Connection_ = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Use this constructor before any write, so that Insert_, Update_, Update_SortIndex and
    ''' Delete_ run on the caller's connection and inside its transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    
    ''' <summary>
    ''' Enough for the read and check methods, which open their own connections; a write made after
    ''' this constructor has no connection until the properties are set.
    ''' </summary>
    Public Sub New()
    End Sub
    
    ''' <summary>
    ''' Adds one row for the current company and stamps it with the current user, date and time. It
    ''' returns True once ExecuteNonQuery completes. It does not clear Err_, so Err_ is meaningful
    ''' only after a False result.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Const Rutine_Name As String = ClassFullName_ & "Insert_"
        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            
            'Company
            Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            'User
            Dim c_UserInfo_RowID As Integer = CInt(CurrentUserInfo_.RowID)
            'Date Time
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            ' The date and time are text values from FarsiDate.strFarsiDate and MyFormatTime,
            ' taken from the client at call time rather than from the server.
            Dim FTimeInsert_ As String = Common.Common.MyFormatTime
            
            
            ' FieldNames and FieldValues are matched by position, so adding a column means adding
            ' an entry at the same index in both arrays. IsActive, RowUpdateVersion and the server
            ' date-time columns are not written here.
            Dim FieldNames() As Object = {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim FieldValues() As Object = {GN_Company_ID_, RowName_, RowNameEn_, SortIndex_, RowDesc_, c_UserInfo_RowID, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}
            
            Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldNames, FieldValues)
            ' The command runs on the caller's connection and transaction, so the insert commits
            ' or rolls back with the caller's other work.
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            Result_ = True
        Catch ex As SqlClient.SqlException
            ' A SqlException is recorded as "Err.Number/ErrorCode". Any other exception is
            ' recorded with the VB Err description and number, and the method then returns False.
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            ' Runs on both success and failure, so the command built by SQL_Builder is released
            ' either way.
            Cmd.Dispose()
        End Try
        Return Result_
    End Function
    
    ''' <summary>
    ''' Overwrites the editable fields of one row and stamps the updating user, date and time. It
    ''' returns True whenever the command runs, even if no row has that RowID; CanEdit is the
    ''' existence check.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Const Rutine_Name As String = ClassFullName_ & "Update_"
        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            
            'User
            Dim c_UserInfo_RowID As Integer = CInt(CurrentUserInfo_.RowID)
            'Date Time
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.Common.MyFormatTime
            
            ' These two values are SQL expressions, not data, and carry the <<Sql_Keyword>> marker
            ' for Build_Update_Command. The server time is set from GETDATE(), and
            ' RowUpdateVersion rises by one from its stored value, so a version of 3 becomes 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            
            Dim FieldNames() As Object = {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim FieldValues() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, c_UserInfo_RowID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            
            
            ' The row is matched by RowID alone, with no GN_Company_ID condition. The @RowID
            ' parameter named in this clause is added after the command is built.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            
            Cmd.ExecuteNonQuery()
            Result_ = True
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return Result_
    End Function
    
    ''' <summary>
    ''' Changes only SortIndex. It leaves UpdatedBy, the update date and time, and RowUpdateVersion
    ''' as they were.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean
        Const Rutine_Name As String = ClassFullName_ & "Update_SortIndex"
        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            
            Dim FieldNames() As Object = {SortIndex}
            Dim FieldValues() As Object = {SortIndex_}
            
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            
            Cmd.ExecuteNonQuery()
            Result_ = True
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return Result_
    End Function
    
    ''' <summary>
    ''' Removes the row by RowID. It returns True once the command runs, whether or not a row
    ''' matched.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Const Rutine_Name As String = ClassFullName_ & "Delete_"
        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            
            Dim FieldNames() As Object = {RowID}
            Dim FieldValues() As Object = {RowID_}
            
            ' The single RowID field and value pair is passed to Build_Delete_Command, which forms
            ' the delete condition from it.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldNames, FieldValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            Result_ = True
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return Result_
    End Function
    
    ''' <summary>
    ''' Returns the row with this RowID, with all table columns, and with no company or IsActive
    ''' filter. The result is an empty table when no row matches or when the query fails.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Const Rutine_Name As String = ClassFullName_ & "Select_By_RowID"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        ' A separate connection from CnString, so this read does not see the caller's uncommitted
        ' transaction work.
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Cn.Open()
            
            Cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = Cmd
            DA.Fill(DS)
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Fill adds a table only when the query runs, so a failure before Fill still returns an
        ' empty DataTable rather than Nothing.
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function
    
    ''' <summary>
    ''' Lists the current company's rows, each with the user names of its inserter and updater.
    ''' IsActive_ selects all, active or inactive rows. Where_ and SortFileds_ are added as raw SQL
    ''' after the inner query. A Nothing SortFileds_ fails at Trim and produces an empty table.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Const Rutine_Name As String = ClassFullName_ & "Select_All"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            
            Dim IsActiveString_ As String = ""
            ' An enum value not listed here leaves the string empty, which means no IsActive
            ' filter.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All_Rows
                    IsActiveString_ = ""
                Case ERP_Common.Enums.IsActive.Active_Rows
                    IsActiveString_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Inactive_Rows
                    IsActiveString_ = "and (A.IsActive=0)"
            End Select
            
            Dim Result_ As String = ""
            
            ' U1 and U2 are left joins, so a row whose InsertedBy or UpdatedBy matches no
            ' SC_UserInfo row is still returned, with a null name.
            Result_ &= "SELECT A.*" & vbCrLf
            
            Result_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Result_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            
            
            Result_ &= "FROM CR_CallOutcomeType A " & vbCrLf
            Result_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Result_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Result_ &= "WHERE (1=1)" & vbCrLf
            Result_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            
            Result_ &= IsActiveString_ & vbCrLf
            
            Dim SqlText_ As String = ""
            
            ' READ UNCOMMITTED reads without waiting on locks held by open transactions, so the
            ' result can include changes that are not yet committed.
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ and SortFileds_ refer to the computed
            ' columns InsertedBy_N and UpdatedBy_N as plain names.
            SqlText_ &= "(" & Result_ & ")Q" & vbCrLf
            
            SqlText_ &= "WHERE (1=1) " & vbCrLf
            
            ' Where_ follows "WHERE (1=1)", so it must be empty or start with AND or OR. For
            ' example, "AND (IsActive = 1)" adds one more condition.
            SqlText_ &= Where_ & vbCrLf
            ' A blank or whitespace-only SortFileds_ falls back to SortIndex ascending.
            If SortFileds_.Trim.Length > 0 Then
                SqlText_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlText_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            
            SqlText_ &= vbCrLf
            
            Cn.Open()
            
            
            
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlText_
            
            ' The company filter is always parameterized, so Where_ can narrow the results but
            ' cannot drop the company condition set in the inner query.
            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            
            DA.SelectCommand = Cmd
            DA.Fill(DS)
            
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function
    
    ''' <summary>
    ''' Builds the same query as Select_All, but Q exposes only RowID and SortIndex, so Where_ and
    ''' SortFileds_ may name only those two columns. Errors are recorded under the routine name
    ''' "Select_RowIDs".
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Const Rutine_Name As String = ClassFullName_ & "Select_RowIDs"
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            
            Dim IsActiveString_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All_Rows
                    IsActiveString_ = ""
                Case ERP_Common.Enums.IsActive.Active_Rows
                    IsActiveString_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Inactive_Rows
                    IsActiveString_ = "and (A.IsActive=0)"
            End Select
            
            Dim Result_ As String = ""
            
            ' The joins add no columns here, and the IsActive filter still applies to the inner
            ' rows.
            Result_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            
            Result_ &= "FROM CR_CallOutcomeType A " & vbCrLf
            Result_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Result_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Result_ &= "WHERE (1=1)" & vbCrLf
            Result_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            
            Result_ &= IsActiveString_ & vbCrLf
            
            Dim SqlText_ As String = ""
            
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT * FROM " & vbCrLf
            SqlText_ &= "(" & Result_ & ")Q" & vbCrLf
            
            SqlText_ &= "WHERE (1=1) " & vbCrLf
            
            SqlText_ &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SqlText_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlText_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            
            SqlText_ &= vbCrLf
            
            Cn.Open()
            
            
            
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlText_
            
            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            
            DA.SelectCommand = Cmd
            DA.Fill(DS)
            
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function
    
    ''' <summary>
    ''' Returns one more than the company's largest SortIndex, counting inactive rows too. With
    ''' stored indexes 1, 2 and 5 it returns 6, and with no rows ISNULL makes it 0 + 1 = 1. On any
    ''' error it returns the starting value of 1.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        Const Rutine_Name As String = ClassFullName_ & "Get_New_SortIndex"
        Dim SortIndex_ As Int64 = 1
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try

            Dim SqlText_ As String = ""
            
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Although the method returns Decimal, the value is passed through CLng. A fractional
            ' maximum of 2.5 gives 3.5, which CLng rounds to even, giving 4.
            SqlText_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            SqlText_ &= "FROM CR_CallOutcomeType A" & vbCrLf
            SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlText_ &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlText_

            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            ' GetNumericValue is given 1 as its fallback value, the same as the starting value of
            ' SortIndex_.
            SortIndex_ = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 1))
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return SortIndex_
    End Function
    
    ''' <summary>
    ''' Returns True when no other row of the current company has this name. Pass the edited row's
    ''' RowID to exclude that row; for a new record, pass an ID that matches no row. Result_ starts
    ''' as False, so a failed query reports the name as not unique.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
        Const Rutine_Name As String = ClassFullName_ & "IsUnique_RowName"
        Dim Result_ As Boolean = False
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try

            Dim SqlText_ As String = ""
            
            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_ &= "SELECT COUNT(*) " & vbCrLf
            SqlText_ &= "FROM CR_CallOutcomeType A" & vbCrLf
            
            SqlText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The name matches if it equals the given text or either of the forms from GetFarsi
            ' and GetArabic. RowNameEn is not checked, and inactive rows count as duplicates.
            SqlText_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            SqlText_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlText_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            SqlText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            
            SqlText_ &= vbCrLf

            Cn.Open()

            Cmd.Connection = Cn
            ' CommandTimeout is in seconds, so this query may run for 2000 seconds before it times
            ' out.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlText_
            
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            
            Dim CountRowsInDataBase As Int64 = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0))
            
            ' Any count above zero means another row already holds the name, so the result is
            ' False.
            If CountRowsInDataBase = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If
        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = Rutine_Name
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = Rutine_Name
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Result_
    End Function
    
    ''' <summary>
    ''' Clears Err_ first, then reports whether the row still exists. A failed lookup also returns
    ''' an empty table, so it is reported as not found.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        Err_.ClearErr()
        
        ' The message, in Persian, says the selected record was not found in the database and
        ' cannot be edited.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Result_ = True
        End If
        
        ' The message is shown only when the check fails and the caller asked for it. Otherwise it
        ' stays in Err_.ErrDesc for the caller to read.
        If Not Result_ And IsShowErrMsg_ Then Err_.MsgErr()
        Return Result_
    End Function
    
    ''' <summary>
    ''' Uses the same existence check as CanEdit, with a message that says the record cannot be
    ''' deleted. Only existence is checked here.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        Err_.ClearErr()
        
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Result_ = True
        End If
        
        If Not Result_ And IsShowErrMsg_ Then Err_.MsgErr()
        Return Result_
    End Function
    
End Class
End Namespace
