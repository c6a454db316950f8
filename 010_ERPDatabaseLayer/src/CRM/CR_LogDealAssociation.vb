Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL

Namespace CRM
''' <summary>
''' Data access for CR_LogDealAssociation rows, each linking one CR_Log to one CR_Deal inside the
''' current company. Insert, update and delete run on the Connection and Transaction held by the
''' instance. Every select and lookup opens and closes its own connection from
''' PublicVariables.CnString. Failures are not thrown to the caller, except in
''' Select_RowIDsFor_RenumberSortIndex. They are written into PublicVariables.Err_, and the method
''' returns a fallback value.
''' </summary>
Public Class CR_LogDealAssociation

    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so each logged routine reads as this full class path followed by
    ''' the method name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_LogDealAssociation."

    'Table
    Public Const TableName_ As String = "CR_LogDealAssociation"

    '+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+
    '+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+
    '+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+=+
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column names used by the builder calls, parameter names and the default ORDER BY. The
    ''' hand-written queries further down also spell several of these columns literally, so renaming
    ''' a column means changing both places.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Deal_ID As String = "CR_Deal_ID"
    Public Const CR_Log_ID As String = "CR_Log_ID"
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
    ''' Shared by Insert_, Update_, Update_SortIndex and Delete_, which attach it to every command
    ''' they run. It may be Nothing if the work is not meant to be part of a transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' The write methods expect this connection to be set and already open, because they never open
    ''' it themselves. The read methods declare a local Connection_ that hides this field, so they
    ''' never use it.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Used when the writes must join a caller's open connection and transaction, so that several
    ''' changes can commit or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the select, lookup and
    ''' CanEdit/CanDelete methods, but the write methods need the properties set before they are
    ''' called.
    ''' </summary>
    Public Sub New()
        'Do Nothing
    End Sub

    ''' <summary>
    ''' Adds one association row and returns True once ExecuteNonQuery completes without an
    ''' exception; unlike the update methods, it does not check the affected row count.
    ''' </summary>
    Public Function Insert_(ByVal CR_Deal_ID_ As Int64, ByVal CR_Log_ID_ As Int64, ByVal SortIndex_ As Decimal _
    , ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Exit_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand

        Try

            ' The company and the inserting user come from the logged-in session rather than from
            ' parameters, so a row is always stamped with the current company and user.
            Dim iGN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim iInsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            ' The date and time are stored as formatted strings taken from the client, not from
            ' the server clock.
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Field names and values are matched by position: the Nth name pairs with the Nth
            ' value. Both arrays must keep the same order and length when a column is added.
            Dim InsertFieldsArr_() As Object = {GN_Company_ID, CR_Deal_ID, CR_Log_ID, _
            SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue _
            }
            Dim InsertValuesArr_() As Object = {iGN_Company_ID_, CR_Deal_ID_, CR_Log_ID_, _
            SortIndex_, RowDesc_, iInsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_ _
            }

            ' The builder returns a new command, which replaces the one created above. The Finally
            ' block then disposes whichever command Command_ points to last.
            Command_ = SQL_Builder.Build_Insert_Command(TableName_, InsertFieldsArr_, InsertValuesArr_)
            Command_.Connection = Connection_
            ' Binding the instance transaction is required whenever the connection has an open
            ' transaction; SqlClient rejects commands on such a connection that lack it.
            Command_.Transaction = Transaction_
            Command_.ExecuteNonQuery()

            Exit_ = True

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                ' Combines the VB Err.Number with the SQL ErrorCode as "number/code", so the
                ' logged number is a string for SQL errors and a plain number otherwise.
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            Exit_ = False
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            Exit_ = False
        Finally
            Command_.Dispose()
        End Try

        Return Exit_

    End Function

    ''' <summary>
    ''' Rewrites the editable fields and audit stamps of one row selected by RowID. It returns False
    ''' either when an exception is caught or when no row matched. In the no-match case Err_ is not
    ''' touched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String _
    , ByVal IsActive_ As Boolean) As Boolean

        Dim Exit_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim iUpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are strings that start with the <<Sql_Keyword>> prefix followed by
            ' SQL text. One is GETDATE() on the server; the other increments the stored
            ' RowUpdateVersion by one on every update.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim UpdateFieldsArr_() As Object = {IsActive, SortIndex, RowDesc, UpdatedBy, FDateUpdate, _
            FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim UpdateValuesArr_() As Object = {IsActive_, SortIndex_, RowDesc_, iUpdatedBy_, FDateUpdate_, _
            FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text names the @RowID parameter, which is added after the builder returns.
            ' The builder therefore only needs to produce the SET list.
            Command_ = SQL_Builder.Build_Update_Command(TableName_, UpdateFieldsArr_, UpdateValuesArr_, "(" & RowID & " = @RowID" & ")")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_

            ' Must come before ExecuteNonQuery; without it the statement fails because @RowID is
            ' undeclared.
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            ' A RowID that no longer exists updates zero rows, which leaves Exit_ False.
            If Command_.ExecuteNonQuery() > 0 Then
                Exit_ = True
            End If

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            Exit_ = False
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            Exit_ = False
        Finally
            Command_.Dispose()
        End Try

        Return Exit_

    End Function

    ''' <summary>
    ''' Changes only SortIndex and leaves the audit columns and RowUpdateVersion alone. This allows
    ''' reordering, for example renumbering rows 1, 2, 3 after a delete, without recording it as a
    ''' user edit.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean

        Dim Exit_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand

        Try

            ' Same positional pairing of name and value as in Update_, with a single column.
            Dim UpdateFieldsArr_() As Object = {SortIndex}
            Dim UpdateValuesArr_() As Object = {SortIndex_}

            Command_ = SQL_Builder.Build_Update_Command(TableName_, UpdateFieldsArr_, UpdateValuesArr_, "(" & RowID & " = @RowID" & ")")
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_

            Command_.Parameters.AddWithValue("@RowID", RowID_)

            If Command_.ExecuteNonQuery() > 0 Then
                Exit_ = True
            End If

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
            Exit_ = False
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
            Exit_ = False
        Finally
            Command_.Dispose()
        End Try

        Return Exit_

    End Function

    ''' <summary>
    ''' Removes the row outright. It returns False when the RowID matched nothing or an exception
    ''' was caught.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim Exit_ As Boolean = False
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim WhereFieldsArr_() As Object = {RowID}
            Dim WhereValuesArr_() As Object = {RowID_}

            ' Here the builder receives the RowID condition as name and value arrays, unlike the
            ' update methods, which pass a WHERE string and add @RowID themselves.
            Command_ = SQL_Builder.Build_Delete_Command(TableName_, WhereFieldsArr_, WhereValuesArr_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_

            ' Zero affected rows, meaning the row was already gone, gives False.
            If Command_.ExecuteNonQuery() > 0 Then
                Exit_ = True
            End If

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            Exit_ = False
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            Exit_ = False
        Finally
            Command_.Dispose()
        End Try

        Return Exit_

    End Function

    ''' <summary>
    ''' Returns every column of one row, or an empty table if the row is absent or the query failed.
    ''' CanEdit and CanDelete use the row count as an existence test.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        ' A new connection opened from CnString, so this read sees nothing that is uncommitted
        ' inside the instance's transaction unless the server isolation allows it.
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Connection_.Open()

            ' The filter is passed as a WHERE string that refers to @RowID, which is bound on the
            ' next lines.
            Command_ = SQL_Builder.Build_SelectAll_Command(TableName_, "" & RowID & " = @RowID")
            Command_.Connection = Connection_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)


        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            ' Cleanup runs on success and on failure; the connection is closed only if Open
            ' succeeded.
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        ' When Fill never ran because of an exception, the DataSet has no tables. An empty
        ' DataTable is returned so callers can still read Rows.Count.
        If DataSet_.Tables.Count = 0 Then Return New DataTable
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the associations of one deal for the current company, with details of the linked log,
    ''' the lookup captions, a count of active comments and the user names. Where_ and SortFileds_
    ''' are raw SQL fragments from the caller. An empty table is returned on failure.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal CR_Deal_ID_ As Int64 _
    , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            ' Turns the enum into an extra filter: All adds nothing, Active keeps IsActive=1 and
            ' InActive keeps IsActive=0. The fragment starts with "and" so it can follow the fixed
            ' WHERE conditions directly.
            Dim ActiveSection_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : ActiveSection_ = ""
                Case Enums.IsActive.Active : ActiveSection_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : ActiveSection_ = "and (A.IsActive=0)"
            End Select

            Dim sqlTextQ As String = ""
            sqlTextQ &= "SELECT A.*" & vbCrLf
            sqlTextQ &= ",L.LogDescribe" & vbCrLf
            sqlTextQ &= ",L.CreateFDate" & vbCrLf
            sqlTextQ &= ",L.CreateMDate" & vbCrLf
            sqlTextQ &= ",L.CreateFTime" & vbCrLf
            sqlTextQ &= ",L.DurationHour" & vbCrLf
            sqlTextQ &= ",L.DurationMinute" & vbCrLf
            sqlTextQ &= ",FLT.Caption AS CR_Fix_LogType_ID_N" & vbCrLf
            sqlTextQ &= ",COCT.RowName AS CR_CallOutcomeType_ID_N" & vbCrLf
            ' Correlated subquery: for each association it counts the active rows in
            ' CR_CommentLogAssociation that point to the same log, so a log with three active
            ' comments shows 3.
            sqlTextQ &= ",CountComment = (SELECT COUNT(CLA.RowID) FROM CR_CommentLogAssociation CLA WHERE (CLA.CR_Log_ID = A.CR_Log_ID) AND (CLA.IsActive = 1))" & vbCrLf
            sqlTextQ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            sqlTextQ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            sqlTextQ &= "FROM CR_LogDealAssociation A " & vbCrLf
            ' LEFT JOINs keep the association row even when the log, log type, outcome type or
            ' user is missing. In that case the joined columns come back as DBNull.
            sqlTextQ &= "LEFT JOIN CR_Log L ON A.CR_Log_ID = L.RowID" & vbCrLf
            sqlTextQ &= "LEFT JOIN CR_Fix_LogType FLT ON L.CR_Fix_LogType_ID = FLT.RowID" & vbCrLf
            sqlTextQ &= "LEFT JOIN CR_CallOutcomeType COCT ON L.CR_CallOutcomeType_ID = COCT.RowID" & vbCrLf
            sqlTextQ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            sqlTextQ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' "WHERE (1=1)" lets every later condition be appended uniformly as "AND ...".
            sqlTextQ &= "WHERE (1=1)" & vbCrLf
            sqlTextQ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sqlTextQ &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
            sqlTextQ &= ActiveSection_ & vbCrLf

            Dim sqlText As String = ""
            ' Reads without waiting on locks held by other transactions, and may return rows those
            ' transactions have not committed yet.
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sqlText &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets the caller's Where_ and SortFileds_ refer
            ' to computed and aliased columns such as CountComment or InsertedBy_N.
            sqlText &= "(" & sqlTextQ & ")Q" & vbCrLf
            sqlText &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended after "WHERE (1=1)", so it must be empty or begin with a
            ' connective such as "AND (...)".
            sqlText &= Where_ & vbCrLf
            ' A Nothing SortFileds_ makes .Trim throw, which lands in the catch below. A blank
            ' string falls back to ascending SortIndex.
            If SortFileds_.Trim.Length > 0 Then
                sqlText &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                sqlText &= "ORDER BY " & SortIndex & " ASC" & vbCrLf
            End If
            sqlText &= vbCrLf

            Connection_.Open()

            With Command_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandText = sqlText

                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With
            End With

            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        If DataSet_.Tables.Count = 0 Then Return New DataTable
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Same filtering as Select_All, but it returns only RowID and SortIndex, which is what a
    ''' renumbering pass needs. Unlike the other reads, it rethrows errors after logging them.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal CR_Deal_ID_ As Int64 _
    , ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim ActiveSection_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All : ActiveSection_ = ""
                Case Enums.IsActive.Active : ActiveSection_ = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive : ActiveSection_ = "and (A.IsActive=0)"
            End Select

            Dim sqlTextQ As String = ""
            sqlTextQ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            sqlTextQ &= "FROM CR_LogDealAssociation A " & vbCrLf
            sqlTextQ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            sqlTextQ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            sqlTextQ &= "WHERE (1=1)" & vbCrLf
            sqlTextQ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sqlTextQ &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
            sqlTextQ &= ActiveSection_ & vbCrLf

            Dim sqlText As String = ""
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sqlText &= "SELECT * FROM " & vbCrLf
            sqlText &= "(" & sqlTextQ & ")Q" & vbCrLf
            sqlText &= "WHERE (1=1) " & vbCrLf
            sqlText &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                sqlText &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                sqlText &= "ORDER BY " & SortIndex & " ASC" & vbCrLf
            End If
            sqlText &= vbCrLf

            Connection_.Open()

            With Command_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandText = sqlText

                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With
            End With

            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                ' The routine label logged here is "Select_RowIDs", not the full method name.
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
            ' Rethrowing lets a caller abort the renumbering instead of reordering against an
            ' empty list; the Finally block still closes the connection.
            Throw
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        ' Reached only after Fill succeeded, so Tables(0) exists, even if it has no rows.
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the next free sort position within a deal for the current company. It counts all
    ''' rows, active or not.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Deal_ID_ As Int64) As Decimal

        ' Stays 1 if the query fails, so a failure yields the same answer as a deal with no rows.
        Dim Result_ As Int64 = 1
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim sqlText As String = ""
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Worked example: existing indexes 1, 2 and 5 give MAX 5, so the result is 6. A deal
            ' with no rows gives MAX NULL, ISNULL turns it into 0, and the result is 1.
            sqlText &= "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & vbCrLf
            sqlText &= "FROM CR_LogDealAssociation A" & vbCrLf
            sqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sqlText &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
            sqlText &= vbCrLf

            Connection_.Open()

            With Command_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandText = sqlText

                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With

                ' ExecuteScalar returns the first column of the first row, which is the single
                ' computed value. It goes through GetNumericValue with 1 as the second argument
                ' before being assigned.
                Result_ = CDec(GetNumericValue(.ExecuteScalar, 1))
            End With

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            ' The command is released by dropping the reference rather than by calling Dispose;
            ' the connection is still closed explicitly.
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Looks up which deal a given association row belongs to.
    ''' </summary>
    Public Function Get_CR_Deal_ID(ByVal RowID_ As Int64) As Int64

        ' -1 is the sentinel returned when the query throws, because Result_ keeps its initial
        ' value.
        Dim Result_ As Int64 = -1
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim sqlText As String = ""
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sqlText &= "SELECT A.CR_Deal_ID " & vbCrLf
            sqlText &= "FROM CR_LogDealAssociation A" & vbCrLf
            sqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
            sqlText &= vbCrLf

            Connection_.Open()

            With Command_
                .Connection = Connection_
                ' CommandTimeout is in seconds, so this allows the lookup to run far longer than
                ' the 30-second SqlCommand default.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = sqlText
                .Parameters.AddWithValue("@RowID", RowID_)
                ' The scalar goes through GetNumericValue with -1 as the second argument, matching
                ' the sentinel above.
                Result_ = CDec(GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
            End With
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Same lookup as Get_CR_Deal_ID, returning the linked log's id instead, with -1 when the query
    ''' throws.
    ''' </summary>
    Public Function Get_CR_Log_ID(ByVal RowID_ As Int64) As Int64

        Dim Result_ As Int64 = -1
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            Dim sqlText As String = ""
            sqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sqlText &= "SELECT A.CR_Log_ID " & vbCrLf
            sqlText &= "FROM CR_LogDealAssociation A" & vbCrLf
            sqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
            sqlText &= vbCrLf

            Connection_.Open()

            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = sqlText
                .Parameters.AddWithValue("@RowID", RowID_)
                Result_ = CDec(GetNumericValue(.ExecuteScalar, -1))
            End With

        Catch SqlExp_ As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp_.Message
                .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Log_ID"
            End With
        Catch Exp_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Log_ID"
            End With
        Finally
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Decides whether an association may be edited. The row must exist, and the rule is then
    ''' delegated entirely to CR_Log.CanEdit for the linked log. The reason for a refusal is left in
    ''' PublicVariables.Err_.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        ' Clears Err_ first so that the message shown at the end comes only from this check.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID also returns an empty table when the query fails, so a database error is
        ' reported here as "not found".
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            ' The log id is fetched in a second query. If that lookup fails it is -1, and the
            ' CR_Log check is then made against that value.
            Dim CR_Log_ID_ As Int64 = Get_CR_Log_ID(RowID_)
            Dim thisLog As New CR_Log
            ' False is passed so that CR_Log does not show its own message. Its reason stays in
            ' Err_ and is shown at most once, below.
            If thisLog.CanEdit(CR_Log_ID_, False) Then
                Result_ = True
            End If
        End If

        ' The message is shown only when the answer is False and the caller asked for it.
        If Result_ = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Result_

    End Function

    ''' <summary>
    ''' Mirrors CanEdit for deletion: the row must exist, then CR_Log.CanDelete on the linked log
    ''' decides, and any message is shown once at the end if requested.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Dim CR_Log_ID_ As Int64 = Get_CR_Log_ID(RowID_)
            Dim thisLog As New CR_Log
            If thisLog.CanDelete(CR_Log_ID_, False) Then
                Result_ = True
            End If
        End If

        If Result_ = False And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Result_

    End Function

End Class
End Namespace
