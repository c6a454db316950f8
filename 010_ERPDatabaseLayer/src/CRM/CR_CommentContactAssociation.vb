Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace CRM
''' <summary>
'''  رابطه بین نظر و کسبه/مشتریان
''' </summary>
Public Class CR_CommentContactAssociation
    ''' <summary>
    ''' Reads and writes the rows that link a comment to a contact, scoped to the current company
    ''' taken from PublicVariables. Insert_, Update_, Update_SortIndex and Delete_ run on the
    ''' Connection and Transaction the caller supplies, so those must be set before any write call.
    ''' The read methods open their own short-lived connection from PublicVariables.CnString, and
    ''' most of them read uncommitted data. No method lets an exception escape: each records
    ''' message, number and routine in PublicVariables.Err_ and returns False, -1, 1 or an empty
    ''' table instead. Get_New_SortIndex, Select_RowIDsFor_RenumberSortIndex and Update_SortIndex
    ''' support per-contact ordering, and CanEdit and CanDelete defer to CR_Comment for the linked
    ''' comment.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_CommentContactAssociation."
    ''' <summary>
    ''' Passed to SQL_Builder for insert, update, delete and select-by-id. The hand-written queries
    ''' in Select_All, Select_RowIDsFor_RenumberSortIndex, Get_New_SortIndex and the Get_ methods
    ''' spell the table name out literally, so a rename must touch both.
    ''' </summary>
    Public Const TableName_ As String = "CR_CommentContactAssociation"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Comment_ID As String = "CR_Comment_ID"
    Public Const CR_Contact_ID As String = "CR_Contact_ID"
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
    ''' The write methods copy this onto every command they run. If the Connection has an active
    ''' local transaction, ADO.NET rejects a command whose Transaction is not set. That error is
    ''' caught and logged, and the method returns False.
    ''' </summary>
    Dim Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' The write methods never open this connection, so it must already be open. Otherwise
    ''' ExecuteNonQuery throws, the error is recorded in Err_, and False is returned.
    ''' </summary>
    Dim Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor when the writes must join an existing transaction on an already open
    ''' connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' With this constructor, only the read methods, CanEdit and CanDelete work until Connection
    ''' (and Transaction, if needed) are assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one link row and returns True once ExecuteNonQuery finishes without an exception. The
    ''' affected-row count is not checked. Company and user come from the current session, the date
    ''' from FarsiDate.strFarsiDate and the time from MyFormatTime. IsActive, the server timestamps
    ''' and RowUpdateVersion are not supplied, so they get whatever the table assigns.
    ''' </summary>
    Public Function Insert_( _
                    ByVal CR_Comment_ID_ As Long, _
                    ByVal CR_Contact_ID_ As Long, _
                    ByVal SortIndex_ As Decimal, _
                    ByVal RowDesc_ As String, _
                    ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Starts at False so that any path ending in a Catch block returns failure.
        Insert_ = False

        ' This placeholder command is replaced by the builder's command at the
        ' Build_Insert_Command call. Finally disposes whichever one the variable holds at that
        ' point.
        Dim Insert_Command As SqlCommand = New SqlCommand
        Try
            Dim GN_Company_ID_val As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_val As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_val As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_val As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Coloms_ and Values_ are matched by position. A new column must be added at the same
            ' index in both arrays, or values land in the wrong columns.
            Dim Coloms_() As Object = {GN_Company_ID, _
                                       CR_Comment_ID, _
                                       CR_Contact_ID, _
                                       SortIndex, _
                                       RowDesc, _
                                       InsertedBy, _
                                       FDateInsert, _
                                       FTimeInsert, _
                                       UniqueIdentifierValue}
            Dim Values_() As Object = {GN_Company_ID_val, _
                                       CR_Comment_ID_, _
                                       CR_Contact_ID_, _
                                       SortIndex_, _
                                       RowDesc_, _
                                       InsertedBy_val, _
                                       FDateInsert_val, _
                                       FTimeInsert_val, _
                                       UniqueIdentifierValue_}

            Insert_Command = SQL_Builder.Build_Insert_Command(TableName_, Coloms_, Values_)

            Insert_Command.Connection = Connection_
            Insert_Command.Transaction = Transaction_
            ' Runs on the caller's connection and transaction. Nothing is committed here;
            ' committing or rolling back is up to the owner of Transaction_.
            Insert_Command.ExecuteNonQuery()

            Insert_ = True
        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Insert_Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Changes only IsActive, SortIndex, RowDesc and the update audit columns of the row with the
    ''' given RowID. Company, comment and contact stay untouched. Returns True whenever the command
    ''' runs without error, even if no row matched.
    ''' </summary>
    Public Function Update_( _
                    ByVal RowID_ As Long, _
                    ByVal SortIndex_ As Decimal, _
                    ByVal RowDesc_ As String, _
                    ByVal IsActive_ As Boolean) As Boolean

        Update_ = False

        Dim Update_Command As New SqlCommand
        Try
            Dim UpdatedBy_val As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_val As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_val As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are strings that carry a marker and SQL text rather than plain
            ' data. The text computes the server time and the current version plus one. Their
            ' positions in Coloms_ and Values_ must remain matched.
            Dim UpdateServerDateTime_val As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_val As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            Dim Coloms_() As Object = {IsActive, _
                                       SortIndex, _
                                       RowDesc, _
                                       UpdatedBy, _
                                       FDateUpdate, _
                                       FTimeUpdate, _
                                       UpdateServerDateTime, _
                                       RowUpdateVersion}
            Dim Values_() As Object = {IsActive_, _
                                       SortIndex_, _
                                       RowDesc_, _
                                       UpdatedBy_val, _
                                       FDateUpdate_val, _
                                       FTimeUpdate_val, _
                                       UpdateServerDateTime_val, _
                                       RowUpdateVersion_val}
            ' The WHERE text refers to @RowID, which is added to the command after it is built.
            ' RowID is not in Coloms_, so this name does not collide with any parameter the
            ' builder creates for the SET list.
            Update_Command = SQL_Builder.Build_Update_Command(TableName_, Coloms_, Values_, "(" & RowID & " = @" & RowID & ")")

            Update_Command.Connection = Connection_
            Update_Command.Transaction = Transaction_

            Update_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            Update_Command.ExecuteNonQuery()

            Update_ = True

        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Update_Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only SortIndex and leaves the audit columns and RowUpdateVersion as they are.
    ''' Unlike Update_, it returns True only when at least one row changed, so an unknown RowID
    ''' gives False without touching Err_.
    ''' </summary>
    Public Function Update_SortIndex( _
                    ByVal RowID_ As Long, _
                    ByVal SortIndex_ As Decimal) As Boolean

        Update_SortIndex = False

        Dim Update_Command As SqlCommand = New SqlCommand
        Try
            Dim Coloms_() As Object = {SortIndex}
            Dim Values_() As Object = {SortIndex_}
            Update_Command = SQL_Builder.Build_Update_Command(TableName_, Coloms_, Values_, "(" & RowID & " = @" & RowID & ")")

            Update_Command.Connection = Connection_
            Update_Command.Transaction = Transaction_

            Update_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            ' ExecuteNonQuery returns the affected-row count. Example: a RowID that no longer
            ' exists gives 0, and the result stays False.
            If Update_Command.ExecuteNonQuery() > 0 Then
                Update_SortIndex = True
            End If
        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            Update_Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row whose RowID matches, using the builder's column/value pairing as the filter.
    ''' Returns True even when no row matched, because the row count is ignored.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Delete_ = False

        Dim Delete_Command As New SqlClient.SqlCommand
        Try
            Dim Coloms_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}

            Delete_Command = SQL_Builder.Build_Delete_Command(TableName_, Coloms_, Values_)

            Delete_Command.Connection = Connection_
            Delete_Command.Transaction = Transaction_
            Delete_Command.ExecuteNonQuery()

            Delete_ = True

        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Delete_Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every column of one row on a fresh connection, outside any caller transaction, with no
    ''' company filter. If the row is missing or the query fails, the result is a table with no
    ''' rows.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Ds_Temp As New DataSet
        Dim Da_Temp As New SqlDataAdapter
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Temp As New SqlCommand
        Try

            Cn_Temp.Open()
            ' The filter text ends up as "RowID = @RowID", and the matching parameter is added
            ' right after the connection is assigned.
            Cm_Temp = SQL_Builder.Build_SelectAll_Command(TableName_, "" & RowID & " = @" & RowID & "")
            Cm_Temp.Connection = Cn_Temp
            Cm_Temp.Parameters.AddWithValue("@" & RowID, RowID_)
            Da_Temp.SelectCommand = Cm_Temp
            Da_Temp.Fill(Ds_Temp)

        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cm_Temp.Dispose()
            Da_Temp.Dispose()
            ' Closes the connection only if Open succeeded. If Open itself threw, there is nothing
            ' to close.
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try

        ' When Fill never ran, the DataSet has no tables. An empty table with no columns is added
        ' so callers can always test Rows.Count, as CanEdit and CanDelete do, but they must not
        ' assume any columns exist.
        If Ds_Temp.Tables.Count = 0 Then Ds_Temp.Tables.Add()
        Return Ds_Temp.Tables(0)

    End Function

    ''' <summary>
    ''' Lists one contact's links in the current company. Each row also carries the comment text and
    ''' the names of the inserting and updating users, as InsertedBy_N and UpdatedBy_N. The LEFT
    ''' JOINs keep link rows even when the comment or user row is missing.
    ''' </summary>
    Public Function Select_All( _
                        ByVal IsActive_ As Enums.IsActive, _
                        ByVal CR_Contact_ID_ As Long, _
                        ByVal Where_ As String, _
                        ByVal SortFileds_ As String) As DataTable

        Dim Ds_Temp As New DataSet
        Dim Da_Temp As New SqlDataAdapter
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Temp As New SqlCommand
        Try
            Dim IsActive_Str As String = ""
            ' Maps the enum to an extra predicate on A.IsActive. A value outside the three cases
            ' leaves the string empty, which behaves like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_Str = ""
                Case Enums.IsActive.ActiveRows
                    IsActive_Str = "and (A.IsActive=1)"
                Case Enums.IsActive.NonActiveRows
                    IsActive_Str = "and (A.IsActive=0)"
            End Select

            ' The inner query is wrapped as derived table Q. This lets Where_ and SortFileds_
            ' refer to the joined columns by their output names, such as Comment or InsertedBy_N.
            Dim Sql_Temp As String = ""
            Sql_Temp &= "SELECT A.*" & ControlChars.CrLf
            Sql_Temp &= ",C.Comment" & ControlChars.CrLf
            Sql_Temp &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
            Sql_Temp &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
            Sql_Temp &= "FROM CR_CommentContactAssociation A " & ControlChars.CrLf
            Sql_Temp &= "LEFT JOIN CR_Comment C ON A.CR_Comment_ID = C.RowID" & ControlChars.CrLf
            Sql_Temp &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            Sql_Temp &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            Sql_Temp &= "WHERE (1=1)" & ControlChars.CrLf
            Sql_Temp &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            Sql_Temp &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & ControlChars.CrLf
            Sql_Temp &= IsActive_Str & ControlChars.CrLf

            Dim Sql_Temp2 As String = ""
            ' READ UNCOMMITTED lets this list include rows written by transactions that have not
            ' yet committed, such as an Insert_ still pending on another connection.
            Sql_Temp2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Sql_Temp2 &= "SELECT * FROM " & ControlChars.CrLf
            Sql_Temp2 &= "(" & Sql_Temp & ")Q" & ControlChars.CrLf
            Sql_Temp2 &= "WHERE (1=1) " & ControlChars.CrLf
            ' Where_ is appended as raw SQL after "WHERE (1=1)", so it must be empty or begin with
            ' AND. Example: "AND (Comment LIKE N'%x%')". Nothing concatenates as an empty string.
            Sql_Temp2 &= Where_ & ControlChars.CrLf
            ' A blank or whitespace SortFileds_ falls back to ascending SortIndex. Passing Nothing
            ' makes Trim throw, which is caught and yields an empty table.
            If SortFileds_.Trim.Length > 0 Then
                Sql_Temp2 &= "ORDER BY " & SortFileds_ & ControlChars.CrLf
            Else
                Sql_Temp2 &= "ORDER BY SortIndex ASC" & ControlChars.CrLf
            End If
            Sql_Temp2 &= ControlChars.CrLf

            Cn_Temp.Open()
            With Cm_Temp
                .Connection = Cn_Temp
                .CommandType = CommandType.Text
                .CommandText = Sql_Temp2
                With .Parameters
                    ' The company always comes from the session, so callers cannot list another
                    ' company's links through this method.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
            End With
            Da_Temp.SelectCommand = Cm_Temp
            Da_Temp.Fill(Ds_Temp)
        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cm_Temp.Dispose()
            Da_Temp.Dispose()
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try

        If Ds_Temp.Tables.Count = 0 Then Ds_Temp.Tables.Add()
        Return Ds_Temp.Tables(0)

    End Function

    ''' <summary>
    ''' Uses the same filters as Select_All but returns only RowID and SortIndex, in sort order. A
    ''' caller can walk these rows and write new positions back through Update_SortIndex.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex( _
                        ByVal IsActive_ As Enums.IsActive, _
                        ByVal CR_Contact_ID_ As Long, _
                        ByVal Where_ As String, _
                        ByVal SortFileds_ As String) As DataTable

        Dim Ds_Temp As New DataSet
        Dim Da_Temp As New SqlDataAdapter
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Temp As New SqlCommand
        Try
            Dim IsActive_Str As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive_Str = ""
                Case Enums.IsActive.ActiveRows
                    IsActive_Str = "and (A.IsActive=1)"
                Case Enums.IsActive.NonActiveRows
                    IsActive_Str = "and (A.IsActive=0)"
            End Select

            Dim Sql_Temp As String = ""
            ' Only these two columns reach Q, so Where_ and SortFileds_ may refer only to RowID or
            ' SortIndex. Any other name fails the query and produces an empty table.
            Sql_Temp &= "SELECT A.RowID, A.SortIndex " & ControlChars.CrLf
            Sql_Temp &= "FROM CR_CommentContactAssociation A " & ControlChars.CrLf
            Sql_Temp &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            Sql_Temp &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            Sql_Temp &= "WHERE (1=1)" & ControlChars.CrLf
            Sql_Temp &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            Sql_Temp &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & ControlChars.CrLf
            Sql_Temp &= IsActive_Str & ControlChars.CrLf

            Dim Sql_Temp2 As String = ""
            Sql_Temp2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Sql_Temp2 &= "SELECT * FROM " & ControlChars.CrLf
            Sql_Temp2 &= "(" & Sql_Temp & ")Q" & ControlChars.CrLf
            Sql_Temp2 &= "WHERE (1=1) " & ControlChars.CrLf
            Sql_Temp2 &= Where_ & ControlChars.CrLf
            If SortFileds_.Trim.Length > 0 Then
                Sql_Temp2 &= "ORDER BY " & SortFileds_ & ControlChars.CrLf
            Else
                Sql_Temp2 &= "ORDER BY SortIndex ASC" & ControlChars.CrLf
            End If
            Sql_Temp2 &= ControlChars.CrLf

            Cn_Temp.Open()
            With Cm_Temp
                .Connection = Cn_Temp
                .CommandType = CommandType.Text
                .CommandText = Sql_Temp2
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
            End With
            Da_Temp.SelectCommand = Cm_Temp
            Da_Temp.Fill(Ds_Temp)
        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                ' Errors from this method are recorded under the routine name "Select_RowIDs", not
                ' the full method name, so search the error log for that.
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            Cm_Temp.Dispose()
            Da_Temp.Dispose()
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try

        If Ds_Temp.Tables.Count = 0 Then Ds_Temp.Tables.Add()
        Return Ds_Temp.Tables(0)

    End Function

    ''' <summary>
    ''' Returns one more than the highest SortIndex among this contact's links in the current
    ''' company, counting both active and inactive rows. Example: existing 1, 2 and 5 give 6. With
    ''' no rows, ISNULL turns the missing MAX into 0, giving 1. After an error the result is also 1.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Long) As Decimal

        Dim iResult_Temp As Long = 1
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Temp As New SqlCommand
        Try

            Dim Sql_Temp As String = ""

            ' Runs on its own connection with uncommitted reads, so it also sees SortIndex values
            ' from inserts that are pending in other transactions.
            Sql_Temp &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Sql_Temp &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & ControlChars.CrLf
            Sql_Temp &= "FROM CR_CommentContactAssociation A" & ControlChars.CrLf
            Sql_Temp &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            Sql_Temp &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & ControlChars.CrLf
            Sql_Temp &= "" & ControlChars.CrLf

            Cn_Temp.Open()
            With Cm_Temp
                .Connection = Cn_Temp
                .CommandType = CommandType.Text
                .CommandText = Sql_Temp
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                ' ExecuteScalar returns the first column of the first row. GetNumericValue is
                ' given 1 as the fallback, which matches the initial value of iResult_Temp.
                iResult_Temp = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 1)
            End With
        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            ' The command is only released here, not disposed. The connection is still closed if
            ' it was opened.
            Cm_Temp = Nothing
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try
        Return iResult_Temp

    End Function

    ''' <summary>
    ''' Returns the comment linked by the given row, or -1 when the row is absent or the query
    ''' fails. The lookup has no company filter, and CommandTimeout is set in seconds.
    ''' </summary>
    Public Function Get_CR_Comment_ID(ByVal RowID_ As Long) As Long

        Dim iResult_Temp As Long = -1
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Temp As New SqlCommand
        Try

            Dim Sql_Temp As String = ""

            Sql_Temp &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Sql_Temp &= "SELECT A.CR_Comment_ID " & ControlChars.CrLf
            Sql_Temp &= "FROM CR_CommentContactAssociation A" & ControlChars.CrLf
            Sql_Temp &= "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            Sql_Temp &= "" & ControlChars.CrLf

            Cn_Temp.Open()
            With Cm_Temp
                .Connection = Cn_Temp
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Sql_Temp
                .Parameters.AddWithValue("@RowID", RowID_)
                iResult_Temp = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With
        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Comment_ID"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Comment_ID"
            End With
        Finally
            Cm_Temp = Nothing
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try
        Return iResult_Temp

    End Function

    ''' <summary>
    ''' Same lookup pattern as Get_CR_Comment_ID, but returns the contact side of the link. -1 means
    ''' not found or failed.
    ''' </summary>
    Public Function Get_CR_Contact_ID(ByVal RowID_ As Long) As Long

        Dim iResult_Temp As Long = -1
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Temp As New SqlCommand
        Try

            Dim Sql_Temp As String = ""

            Sql_Temp &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Sql_Temp &= "SELECT A.CR_Contact_ID " & ControlChars.CrLf
            Sql_Temp &= "FROM CR_CommentContactAssociation A" & ControlChars.CrLf
            Sql_Temp &= "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            Sql_Temp &= "" & ControlChars.CrLf

            Cn_Temp.Open()
            With Cm_Temp
                .Connection = Cn_Temp
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Sql_Temp
                .Parameters.AddWithValue("@RowID", RowID_)
                iResult_Temp = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With

        Catch SQLException As SqlException
            With PublicVariables.Err_
                .ErrDesc = SQLException.Message
                .ErrNumber = Err.Number & "/" & SQLException.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
            End With
        Catch Exception As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
            End With
        Finally
            Cm_Temp = Nothing
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try

        Return iResult_Temp

    End Function

    ''' <summary>
    ''' Clears Err_ first so any message afterwards comes from this check. An association row is
    ''' editable only if it exists and the linked comment passes CR_Comment.CanEdit. That inner call
    ''' is given False, so only this method decides whether to display the error.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanEdit = False

        PublicVariables.Err_.ClearErr()

        ' Used only as an existence test. A query failure also gives zero rows, and the "record
        ' not found, cannot edit" text then replaces the SQL error that Select_By_RowID recorded.
        Dim dt_Temp As DataTable = Select_By_RowID(RowID_)
        If dt_Temp.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

        Else

            ' بدست آوردن کلید اصلی
            Dim p_CR_Comment_ID As Long = Get_CR_Comment_ID(RowID_)

            ' چک کردن امکان ویرایش
            Dim Db_ As New CR_Comment
            ' Permission belongs to the parent comment, not the link. Whatever CR_Comment.CanEdit
            ' leaves in Err_ is what MsgErr displays below.
            If Db_.CanEdit(p_CR_Comment_ID, False) Then
                CanEdit = True
            End If
        End If


        ' MsgErr runs only when the check fails and the caller asked for messages. With
        ' IsShowErrMsg_ False, the caller reads the reason from Err_.
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Follows the same pattern as CanEdit. The row must exist, and then deleting the link is
    ''' allowed only if CR_Comment.CanDelete allows deleting the linked comment.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        CanDelete = False

        PublicVariables.Err_.ClearErr()

        Dim dt_Temp As DataTable = Select_By_RowID(RowID_)
        If dt_Temp.Rows.Count = 0 Then
            ' Also reached when Select_By_RowID failed. In that case the "record not found, cannot
            ' delete" text overwrites the recorded SQL error description.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

        Else

            ' بدست آوردن کلید اصلی
            Dim p_CR_Comment_ID As Long = Get_CR_Comment_ID(RowID_)

            ' چک کردن امکان حذف
            Dim Db_ As New CR_Comment
            ' Because of this rule, a link under a comment that cannot be deleted cannot itself be
            ' deleted, even though removing the link would leave the comment row in place.
            If Db_.CanDelete(p_CR_Comment_ID, False) Then
                CanDelete = True
            End If

        End If


        ' The error is shown at most once, here, because the inner CR_Comment check ran with
        ' messages turned off.
        If CanDelete = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

    End Function

End Class

End Namespace
