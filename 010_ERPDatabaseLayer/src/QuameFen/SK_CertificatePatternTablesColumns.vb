Imports ERP_DatabaseLayer.ErpCommonColumn
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Dates
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation.Validating


Namespace QuameFen
''' <summary>
''' Reads and writes rows of SK_CertificatePatternTablesColumns, which form a tree through the
''' self-referencing SK_CertificatePatternTablesColumns_ID parent column; a NULL parent marks a
''' top-level row, and callers pass -1 for it. Insert, update and delete run on the caller's
''' Connection and Transaction, set by the constructor or the properties, so they join the caller's
''' unit of work. Every query instead opens its own connection from PublicVariables.CnString and
''' closes it in Finally. Failures go into the shared PublicVariables.Err_; writes and scalar
''' lookups then return False or a default, while the DataTable methods rethrow.
''' </summary>
Public Class SK_CertificatePatternTablesColumns

#Region "Class Info"
    ''' <summary>
    ''' Prefix joined with a method name to form ErrRutine in every error handler, so the stored
    ''' routine reads as namespace, class and method together.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificatePatternTablesColumns."
#End Region

#Region "Columns"

    '-----------------------------------------------------------------------------------Name of This Table
    Public Const TableName_ As String = "SK_CertificatePatternTablesColumns"

    ''' <summary>
    ''' Each constant holds the exact column name and is spliced into SQL text both as a column and,
    ''' after an @, as a parameter name; several methods also hard-code the same parameter names in
    ''' AddWithValue, so changing a constant's value means changing those strings as well.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Foreign key to the owning pattern table; IsUnique_ColumnOrder and Get_New_ColumnOrder number
    ''' ColumnOrder separately within each value of this column.
    ''' </summary>
    Public Const SK_CertificatePatternTables_ID As String = "SK_CertificatePatternTables_ID"
    ''' <summary>
    ''' Parent link within the same table: the recursive query in Select_LeafNodes_2 joins a row's
    ''' RowID to its children's value here, and NULL marks a top-level column.
    ''' </summary>
    Public Const SK_CertificatePatternTablesColumns_ID As String = "SK_CertificatePatternTablesColumns_ID"
    ''' <summary>
    ''' Position of the column within its pattern table; Get_New_ColumnOrder proposes the next
    ''' number and IsUnique_ColumnOrder checks for clashes.
    ''' </summary>
    Public Const ColumnOrder As String = "ColumnOrder"
    Public Const ColumnCaption As String = "ColumnCaption"
    Public Const ColumnWidth As String = "ColumnWidth"

    ''' <summary>
    ''' Filtered through the IsActive enum in the select methods, where All adds no condition and
    ''' the other two compare with 1 or 0.
    ''' </summary>
    Public Const IsActive As String = "IsActive" '------------------------------------------------------------Mandatory
    Public Const RowDesc As String = "RowDesc"
    ''' <summary>
    ''' Holds a user RowID; the list queries join it to SC_UserInfo to return the user's name as
    ''' InsertedBy_N, and UpdatedBy the same way as UpdatedBy_N.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy" '------------------------------------------------------------Stamp
    Public Const UpdatedBy As String = "UpdatedBy" '------------------------------------------------------------Stamp
    ''' <summary>
    ''' Insert_ fills FDateInsert and FTimeInsert from strFarsiDate and MyFormatTime on the client;
    ''' the update methods fill the matching Update columns the same way.
    ''' </summary>
    Public Const FDateInsert As String = "FDateInsert" '------------------------------------------------------------Stamp
    Public Const FDateUpdate As String = "FDateUpdate" '------------------------------------------------------------Stamp
    Public Const FTimeInsert As String = "FTimeInsert" '------------------------------------------------------------Stamp
    Public Const FTimeUpdate As String = "FTimeUpdate" '------------------------------------------------------------Stamp
    ''' <summary>
    ''' The update methods set UpdateServerDateTime from the server's GETDATE() and raise
    ''' RowUpdateVersion by one in the same statement, so each update through them adds one to the
    ''' version.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime" '------------------------------------------------------------Stamp
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime" '------------------------------------------------------------Stamp
    Public Const RowUpdateVersion As String = "RowUpdateVersion" '------------------------------------------------------------Stamp
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" '------------------------------------------------------------Stamp

    ''' <summary>
    ''' Used only by Insert_, the two Update methods and Delete_; the read methods ignore it and
    ''' open their own connection.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Must already be open when a write method runs, because the write methods attach it to their
    ''' command without opening it.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the parameterized constructor or the properties; the parameterless constructor leaves
    ''' both Nothing, and a write attempted in that state fails, records the error in Err_ and
    ''' returns False.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

#End Region

#Region "Class Routines"
    '----------------------------------------------------------Constructor With Parameters
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' Keeping the caller's transaction and connection makes every later Insert_, Update and
        ' Delete_ call part of that same transaction, committed or rolled back by the caller.
        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub
    '----------------------------------------------------------Constructor Without Parameters
    Public Sub New()

    End Sub

#End Region

#Region "Transaction_Command_Insert"
    ''' <summary>
    ''' Adds one column row and returns True once ExecuteNonQuery completes; any failure is caught,
    ''' written to Err_ and reported only as False, so callers check the result and then Err_ for
    ''' the reason. Passing -1 as the parent id stores NULL and makes the row a top-level column.
    ''' </summary>
    Public Function Insert_(
                            ByVal SK_CertificatePatternTables_ID_ As Int64,
                            ByVal SK_CertificatePatternTablesColumns_ID_ As Object,
                            ByVal ColumnOrder_ As Int64,
                            ByVal ColumnCaption_ As String,
                            ByVal ColumnWidth_ As Integer,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Result_ As Boolean = False
        ' Created before Try so Finally always has an object to dispose, even if an exception
        ' occurs before the builder hands back its command.
        Dim Command_ As New SqlCommand

        Try
            ' The parent id is typed Object so it can carry DBNull; -1 is the caller's way of
            ' saying no parent. Example: passing -1 stores NULL, so the row is found by Select_All
            ' with -1, while passing 42 stores 42 and the row becomes a child of row 42.
            If SK_CertificatePatternTablesColumns_ID_ = -1 Then SK_CertificatePatternTablesColumns_ID_ = DBNull.Value
            ' Company and inserting user come from the session state in PublicVariables, not from
            ' parameters, so the row belongs to whoever is logged in when this runs.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Date and time are stored as client-side strings, in contrast to the server GETDATE()
            ' stamp written by the update methods.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()
            '----------------------------------------------------------------------------------------Fields
            Dim Fields_() As Object = _
               {
                                   GN_Company_ID,
                                   SK_CertificatePatternTables_ID,
                                   SK_CertificatePatternTablesColumns_ID,
                                   ColumnOrder,
                                   ColumnCaption,
                                   ColumnWidth,
                                   RowDesc,
                                   InsertedBy,
                                   FDateInsert,
                                   FTimeInsert,
                                   UniqueIdentifierValue
               }

            ' Values_ is matched position by position with Fields_, so both arrays must keep the
            ' same length and order; swapping two entries here writes each value into the other's
            ' column.
            Dim Values_() As Object = _
               {
                                   GN_Company_ID_,
                                   SK_CertificatePatternTables_ID_,
                                   SK_CertificatePatternTablesColumns_ID_,
                                   ColumnOrder_,
                                   ColumnCaption_,
                                   ColumnWidth_,
                                   RowDesc_,
                                   InsertedBy_,
                                   FDateInsert_,
                                   FTimeInsert_,
                                   UniqueIdentifierValue_
               }

            '---------------------------------------------------------------------------------------------------Add New Record
            Command_ = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            ' The command runs on the caller's connection and transaction, so the new row stays
            ' uncommitted until the caller commits and vanishes if the caller rolls back.
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.ExecuteNonQuery()
            '----------------------------------------------------------------------------------------------------Return Result
            Result_ = True

        Catch SqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                ' ErrNumber joins the VB Err.Number and the SqlException's ErrorCode with a slash,
                ' so both codes survive in one string.
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                ' For failures other than SqlException the message and number come from the VB Err
                ' object, which the runtime fills from the exception caught here.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Finally
            ' Runs on success and failure alike, releasing the command but leaving the caller's
            ' connection and transaction open for further work.
            Command_.Dispose()
        End Try

        ' True only when ExecuteNonQuery returned without throwing; False means the reason is in
        ' PublicVariables.Err_.
        Return Result_

    End Function
#End Region

#Region "Transaction_Command_Update"

    ''' <summary>
    ''' Changes only the caption of one row by RowID and restamps the update columns; it returns
    ''' True even when no row has that RowID, because the affected row count is not checked here,
    ''' unlike in Delete_.
    ''' </summary>
    Public Function Update_ColumnCaption(ByVal RowID_ As Long, ByVal ColumnCaption_ As String) As Boolean
        Dim Result_ As Boolean = False
        Dim Command_ As New SqlCommand

        Try

            ' The update stamps come from the logged-in user and the client clock, just as the
            ' insert stamps do in Insert_.
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' Unlike the other values, these two are SQL expression text marked with a
            ' <<Sql_Keyword>> prefix, standing for the server clock and the row's current
            ' RowUpdateVersion plus one.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '------------------------------------------------------------------------------------------Fields
            Dim Fields_() As Object = {
                                        ColumnCaption,
                                       UpdatedBy,
                                       FDateUpdate,
                                       FTimeUpdate,
                                       UpdateServerDateTime,
                                       RowUpdateVersion
                                      }

            ' Paired by position with Fields_, so an entry added to one array must be added at the
            ' same index in the other.
            Dim Values_() As Object = {
                                        ColumnCaption_,
                                       UpdatedBy_,
                                       FDateUpdate_,
                                       FTimeUpdate_,
                                       UpdateServerDateTime_,
                                       RowUpdateVersion_
                                      }
            '---------------------------------------------------------------------------------------------------Update Record
            Command_ = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
            ' Runs inside the caller's transaction, so the change is hidden from other connections
            ' until commit, except from readers under READ UNCOMMITTED such as the select methods
            ' in this class.
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            ' The where text given to the builder names @RowID, so this parameter must be added
            ' under that exact name before the command executes.
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Command_.ExecuteNonQuery()
            '----------------------------------------------------------------------------------------------------Return Result
            Result_ = True


        Catch SqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_ColumnCaption"
            End With
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Update_ColumnCaption"
            End With
        Finally
            Command_.Dispose()

        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Same flow as Update_ColumnCaption but writes ColumnWidth; the user, date, time, server time
    ''' and version stamps are updated identically, and a missing RowID still returns True.
    ''' </summary>
    Public Function Update_ColumnWidth(ByVal RowID_ As Long, ByVal ColumnWidth_ As Integer) As Boolean
        Dim Result_ As Boolean = False
        Dim Command_ As New SqlCommand

        Try

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '------------------------------------------------------------------------------------------Fields
            Dim Fields_() As Object = {
                                        ColumnWidth,
                                       UpdatedBy,
                                       FDateUpdate,
                                       FTimeUpdate,
                                       UpdateServerDateTime,
                                       RowUpdateVersion
                                      }

            Dim Values_() As Object = {
                                        ColumnWidth_,
                                       UpdatedBy_,
                                       FDateUpdate_,
                                       FTimeUpdate_,
                                       UpdateServerDateTime_,
                                       RowUpdateVersion_
                                      }
            '---------------------------------------------------------------------------------------------------Update Record
            Command_ = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
            ' The width change and its stamps are part of the caller's transaction, so a rollback
            ' undoes them together.
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            Command_.ExecuteNonQuery()
            '----------------------------------------------------------------------------------------------------Return Result
            Result_ = True


        Catch SqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Update_ColumnWidth"
            End With
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Update_ColumnWidth"
            End With
        Finally
            Command_.Dispose()

        End Try

        Return Result_
    End Function

#End Region

#Region "Transaction_Command_Delete_And_UnDelete"

    ''' <summary>
    ''' Deletes one row by RowID within the caller's transaction and returns True only when at least
    ''' one row was affected, so a RowID that no longer exists yields False without any new entry in
    ''' Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim Command_ As New SqlCommand

        Try

            '------------------------------------------------------------------------------------------Fields
            Dim Fields_() As Object = {RowID}

            ' Single-element field and value arrays give a delete matched on RowID alone, with no
            ' company condition.
            Dim Values_() As Object = {RowID_}
            '---------------------------------------------------------------------------------------------------Delete Record
            Command_ = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
            Command_.Connection = Connection_
            Command_.Transaction = Transaction_
            ' ExecuteNonQuery returns the affected row count. Example: deleting an existing RowID
            ' 7 gives 1 and True; calling it again for 7 gives 0 and False.
            If Command_.ExecuteNonQuery > 0 Then Result_ = True

        Catch SqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = Err.Number & "/" & SqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Delete_"
            End With
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Delete_"
            End With
        Finally
            Command_.Dispose()

        End Try

        Return Result_

    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Returns the rows with the given RowID on a fresh connection outside any caller transaction,
    ''' as an empty table when the RowID is absent; errors are recorded in Err_ and rethrown, so
    ''' CanEdit and CanDelete pass them on to their own callers.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DataSet_ As New Data.DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        ' A new connection per call keeps reads independent of the write Connection property;
        ' Finally closes it whatever happens.
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            '-------------------------------------------------------------------------------------------
            Cn_.Open()
            Command_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Command_.Connection = Cn_
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            '------------------------------------------------------------------------------------------
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch sqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With
            ' Rethrowing after filling Err_ means the Return below runs only on success, so
            ' Tables(0) is never read from an unfilled data set.
            Throw
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' Fill creates Tables(0) even when no row matches, so a missing RowID gives the caller an
        ' empty table rather than an error.
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists one pattern table's columns under a given parent, adding the inserting and updating
    ''' user names; -1 as the parent id selects top-level rows, and Where_ adds a free-form filter
    ''' on the outer query. Example: Select_All(IsActive.IsActive, 5, -1, "") returns the active
    ''' top-level columns of pattern table 5 for the current company.
    ''' </summary>
    Public Function Select_All(
                               ByVal IsActive_ As ERP_Common.Enums.IsActive,
                               ByVal SK_CertificatePatternTables_ID_ As Int64,
                               ByVal SK_CertificatePatternTablesColumns_ID_ As Int64,
                               ByVal Where_ As String
                              ) As DataTable
        Dim DataSet_ As New Data.DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim IsActiveWhereClause_ As String = ""
            ' Maps the enum to an extra AND condition on IsActive; All, and any value not listed
            ' here, add nothing.
            Select Case IsActive_
                Case Is = ERP_Common.Enums.IsActive.All
                    IsActiveWhereClause_ = ""
                Case Is = ERP_Common.Enums.IsActive.IsActive
                    IsActiveWhereClause_ = "and (A.IsActive=1)"
                Case Is = ERP_Common.Enums.IsActive.NotActive
                    IsActiveWhereClause_ = "and (A.IsActive=0)"
            End Select
            '----------------------------------------------------------Select_All
            Dim SQL_ = ""
            ' The inner query aliases the table as A and the two user lookups as U1 and U2; LEFT
            ' JOIN keeps rows whose InsertedBy or UpdatedBy has no matching user, giving NULL
            ' names instead of dropping the row.
            SQL_ &= "SELECT A.*" & vbNewLine
            SQL_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SQL_ &= "FROM " & TableName_ & " A " & vbNewLine
            SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            ' WHERE (1=1) lets every later condition begin with AND, whichever of them are
            ' present.
            SQL_ &= "WHERE (1=1)" & vbNewLine
            SQL_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            SQL_ &= "AND (A." & SK_CertificatePatternTables_ID & " = @" & SK_CertificatePatternTables_ID & ")" & vbNewLine
            ' Top-level rows store NULL, which never matches =, so -1 switches to IS NULL; the
            ' parent parameter is still added below but is simply unused in that case.
            If SK_CertificatePatternTablesColumns_ID_ = -1 Then
                SQL_ &= "AND (A." & SK_CertificatePatternTablesColumns_ID & " IS NULL)" & vbNewLine
            Else
                SQL_ &= "AND (A." & SK_CertificatePatternTablesColumns_ID & " = @" & SK_CertificatePatternTablesColumns_ID & ")" & vbNewLine
            End If
            SQL_ &= IsActiveWhereClause_ & vbNewLine
            SQL_ &= vbNewLine

            ' Wrapping the inner query as Q lets Where_ refer to InsertedBy_N and UpdatedBy_N,
            ' aliases the inner WHERE cannot see; Where_ follows WHERE (1=1), so it must be empty
            ' or begin with AND.
            Dim SQLC_ = ""
            ' READ UNCOMMITTED makes the read take no shared locks, so it does not wait on open
            ' write transactions and may return their uncommitted rows, including ones written
            ' through this class's Transaction.
            SQLC_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLC_ &= "SELECT * FROM " & vbNewLine
            SQLC_ &= "(" & SQL_ & ")Q" & vbNewLine
            SQLC_ &= "WHERE (1=1) " & vbNewLine
            SQLC_ &= Where_ & vbNewLine
            SQLC_ &= vbNewLine

            '-------------------------------------------------------------------------------------------
            Cn_.Open() : Command_.Connection = Cn_ : Command_.CommandType = Data.CommandType.Text : Command_.CommandText = SQLC_
            With Command_
                ' The company comes from the session, so rows of other companies never appear;
                ' these parameter names repeat the column constants by hand.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
                .Parameters.AddWithValue("@SK_CertificatePatternTablesColumns_ID", SK_CertificatePatternTablesColumns_ID_)
            End With
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch sqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' As in Select_By_RowID, reached only after a successful Fill, so Tables(0) exists.
        Return DataSet_.Tables(0)

    End Function
    ''' <summary>
    ''' Same query as Select_All without the pattern table condition, so it finds the children of a
    ''' parent id across every pattern table of the current company; Get_Count_Childs_Leaf walks the
    ''' tree through it.
    ''' </summary>
    Public Function Select_All_2(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal SK_CertificatePatternTablesColumns_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim DataSet_ As New Data.DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim IsActiveWhereClause_ As String = ""
            Select Case IsActive_
                Case Is = ERP_Common.Enums.IsActive.All
                    IsActiveWhereClause_ = ""
                Case Is = ERP_Common.Enums.IsActive.IsActive
                    IsActiveWhereClause_ = "and (A.IsActive=1)"
                Case Is = ERP_Common.Enums.IsActive.NotActive
                    IsActiveWhereClause_ = "and (A.IsActive=0)"
            End Select
            '----------------------------------------------------------Select_All
            Dim SQL_ = ""
            SQL_ &= "SELECT A.*" & vbNewLine
            SQL_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SQL_ &= "FROM " & TableName_ & " A " & vbNewLine
            SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SQL_ &= "WHERE (1=1)" & vbNewLine
            SQL_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            ' With -1 this returns every top-level row of the company, whatever pattern table it
            ' belongs to.
            If SK_CertificatePatternTablesColumns_ID_ = -1 Then
                SQL_ &= "AND (A." & SK_CertificatePatternTablesColumns_ID & " IS NULL)" & vbNewLine
            Else
                SQL_ &= "AND (A." & SK_CertificatePatternTablesColumns_ID & " = @" & SK_CertificatePatternTablesColumns_ID & ")" & vbNewLine
            End If
            SQL_ &= IsActiveWhereClause_ & vbNewLine
            SQL_ &= vbNewLine

            Dim SQLC_ = ""
            SQLC_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLC_ &= "SELECT * FROM " & vbNewLine
            SQLC_ &= "(" & SQL_ & ")Q" & vbNewLine
            SQLC_ &= "WHERE (1=1) " & vbNewLine
            SQLC_ &= Where_ & vbNewLine
            SQLC_ &= vbNewLine

            '-------------------------------------------------------------------------------------------
            Cn_.Open() : Command_.Connection = Cn_ : Command_.CommandType = Data.CommandType.Text : Command_.CommandText = SQLC_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTablesColumns_ID", SK_CertificatePatternTablesColumns_ID_)
            End With
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch sqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return DataSet_.Tables(0)

    End Function
    ''' <summary>
    ''' Returns the leaf columns of one pattern table: rows whose RowID no row of that pattern table
    ''' uses as its parent, sorted by parent and then RowID so siblings stay together. Example: row
    ''' 1 with no parent and rows 2 and 3 under it give rows 2 and 3, because 1 appears as a parent.
    ''' </summary>
    Public Function Select_LeafNodes(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal SK_CertificatePatternTables_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim DataSet_ As New Data.DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            Dim IsActiveWhereClause_ As String = ""
            Select Case IsActive_
                Case Is = ERP_Common.Enums.IsActive.All
                    IsActiveWhereClause_ = ""
                Case Is = ERP_Common.Enums.IsActive.IsActive
                    IsActiveWhereClause_ = "and (A.IsActive=1)"
                Case Is = ERP_Common.Enums.IsActive.NotActive
                    IsActiveWhereClause_ = "and (A.IsActive=0)"
            End Select
            '----------------------------------------------------------Select_All
            Dim SQL_ = ""
            SQL_ &= "SELECT A.*" & vbNewLine
            SQL_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SQL_ &= "FROM " & TableName_ & " A " & vbNewLine
            SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SQL_ &= "WHERE (1=1)" & vbNewLine
            SQL_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            SQL_ &= "AND (A." & SK_CertificatePatternTables_ID & " = @" & SK_CertificatePatternTables_ID & ")" & vbNewLine
            ' The IS NOT NULL in the subquery is needed: top-level rows carry NULL parents, and
            ' one NULL in a NOT IN list makes the test unknown for every row, which would return
            ' nothing.
            SQL_ &= "AND (A." & RowID & " NOT IN(SELECT CTC.SK_CertificatePatternTablesColumns_ID FROM SK_CertificatePatternTablesColumns CTC WHERE CTC.SK_CertificatePatternTables_ID = @SK_CertificatePatternTables_ID AND CTC.SK_CertificatePatternTablesColumns_ID IS NOT NULL))" & vbNewLine
            SQL_ &= IsActiveWhereClause_ & vbNewLine
            SQL_ &= vbNewLine

            Dim SQLC_ = ""
            SQLC_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLC_ &= "SELECT * FROM " & vbNewLine
            SQLC_ &= "(" & SQL_ & ")Q" & vbNewLine
            SQLC_ &= "WHERE (1=1) " & vbNewLine
            SQLC_ &= Where_ & vbNewLine
            ' Sorting is done on the outer query so it applies after Where_; in SQL Server
            ' ascending order places NULL parents, the top-level rows, first.
            SQLC_ &= "ORDER BY SK_CertificatePatternTablesColumns_ID ASC, RowID ASC" & vbNewLine
            SQLC_ &= vbNewLine

            '-------------------------------------------------------------------------------------------
            Cn_.Open() : Command_.Connection = Cn_ : Command_.CommandType = Data.CommandType.Text : Command_.CommandText = SQLC_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The one parameter feeds both the outer condition and the subquery, so both look
                ' at the same pattern table.
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
            End With
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch sqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_LeafNodes"
            End With
            Throw
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Select_LeafNodes"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return DataSet_.Tables(0)

    End Function
    ''' <summary>
    ''' Returns the leaves below a given parent at any depth, with RowLevel counting from 1 at the
    ''' parent's direct children; the parent itself is not in the result. Example: parent 10 with
    ''' children 11 and 12, and 12 with child 13, gives 11 at level 1 and 13 at level 2, while 12 is
    ''' left out as a parent.
    ''' </summary>
    Public Function Select_LeafNodes_2(ByVal SK_CertificatePatternTablesColumns_ID_ As Int64) As DataTable
        Dim DataSet_ As New Data.DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand
        Try
            '----------------------------------------------------------Select_All
            Dim _CTE_ = ""
            ' The anchor part takes the direct children of the given id; the recursive part then
            ' adds the children of every row already found, one level per pass, until a pass finds
            ' none.
            _CTE_ &= "WITH CTE(RowID, SK_CertificatePatternTables_ID, SK_CertificatePatternTablesColumns_ID, ColumnOrder, ColumnCaption, RowLevel)" & vbNewLine
            _CTE_ &= "AS" & vbNewLine
            _CTE_ &= "(" & vbNewLine
            _CTE_ &= "SELECT A.RowID" & vbNewLine
            _CTE_ &= ",A.SK_CertificatePatternTables_ID" & vbNewLine
            _CTE_ &= ",A.SK_CertificatePatternTablesColumns_ID" & vbNewLine
            _CTE_ &= ",A.ColumnOrder" & vbNewLine
            _CTE_ &= ",A.ColumnCaption" & vbNewLine
            _CTE_ &= ",1 AS RowLevel" & vbNewLine
            _CTE_ &= "FROM SK_CertificatePatternTablesColumns A" & vbNewLine
            _CTE_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            _CTE_ &= "AND (A." & SK_CertificatePatternTablesColumns_ID & " = @" & SK_CertificatePatternTablesColumns_ID & ")" & vbNewLine
            _CTE_ &= "UNION ALL" & vbNewLine
            _CTE_ &= "SELECT A.RowID" & vbNewLine
            _CTE_ &= ",A.SK_CertificatePatternTables_ID" & vbNewLine
            _CTE_ &= ",A.SK_CertificatePatternTablesColumns_ID" & vbNewLine
            _CTE_ &= ",A.ColumnOrder" & vbNewLine
            _CTE_ &= ",A.ColumnCaption" & vbNewLine
            _CTE_ &= ",CTE.RowLevel + 1 " & vbNewLine
            _CTE_ &= "FROM CTE" & vbNewLine
            ' Each step joins a found row's RowID to other rows' parent column, walking down the
            ' tree; a cycle in the parent links would keep recursing until SQL Server's default
            ' recursion limit stops the query with an error.
            _CTE_ &= "INNER JOIN SK_CertificatePatternTablesColumns A ON CTE.RowID = A.SK_CertificatePatternTablesColumns_ID" & vbNewLine
            _CTE_ &= ")" & vbNewLine
            _CTE_ &= vbNewLine


            Dim SQLC_ = ""
            SQLC_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' The semicolon ends the SET statement before WITH, which SQL Server requires when a
            ' common table expression follows another statement in the same batch.
            SQLC_ &= ";" & _CTE_ & vbNewLine
            SQLC_ &= "SELECT CTE.* " & vbNewLine
            SQLC_ &= "FROM CTE" & vbNewLine
            SQLC_ &= "WHERE (1=1) " & vbNewLine
            ' A row is a leaf when its RowID is not the parent of any row found; ISNULL turns a
            ' NULL parent into -1 so a NULL in the list cannot make NOT IN unknown for every row.
            SQLC_ &= "AND(CTE.RowID NOT IN (SELECT ISNULL(A.SK_CertificatePatternTablesColumns_ID,-1) FROM CTE A))" & vbNewLine
            SQLC_ &= vbNewLine
            '-------------------------------------------------------------------------------------------
            Cn_.Open() : Command_.Connection = Cn_ : Command_.CommandType = Data.CommandType.Text : Command_.CommandText = SQLC_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTablesColumns_ID", SK_CertificatePatternTablesColumns_ID_)
            End With
            DataAdapter_.SelectCommand = Command_
            DataAdapter_.Fill(DataSet_)

        Catch sqlExc As SqlException
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Select_LeafNodes_2"
            End With
            Throw
        Catch Exc As Exception
            '--------------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Select_LeafNodes_2"
            End With
            Throw
        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row of the same pattern table and company uses ColumnOrder_,
    ''' leaving out the row named by RowID_. Example: with row 5 at order 1 and row 6 at order 2,
    ''' checking order 2 for RowID 6 counts 0 and gives True, and for RowID 5 counts 1 and gives
    ''' False. A failed query also gives False, since Result_ starts False.
    ''' </summary>
    Public Function IsUnique_ColumnOrder(ByVal SK_CertificatePatternTables_ID_ As Int64, ByVal ColumnOrder_ As Int64, ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQLC_ = ""
            SQLC_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLC_ &= "SELECT COUNT(*) " & vbNewLine
            SQLC_ &= "FROM " & TableName_ & " A" & vbNewLine
            SQLC_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            SQLC_ &= "AND (A." & SK_CertificatePatternTables_ID & " = @" & SK_CertificatePatternTables_ID & ")" & vbNewLine
            SQLC_ &= "AND (A." & ColumnOrder & " = @" & ColumnOrder & ")" & vbNewLine
            ' Excluding RowID_ lets an edited row keep its own order; for a new row, a RowID_ that
            ' matches no row means every row of the pattern table is counted.
            SQLC_ &= "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
            SQLC_ &= vbNewLine

            ' CommandTimeout is set to 2000 seconds here, while the DataTable methods keep the
            ' default of 30.
            Cn_.Open() : Command_.Connection = Cn_ : Command_.CommandTimeout = 2000 : Command_.CommandType = Data.CommandType.Text : Command_.CommandText = SQLC_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
                .Parameters.AddWithValue("@ColumnOrder", ColumnOrder_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            If CLng(GetNumericValue(Command_.ExecuteScalar, 0)) = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If

        Catch sqlExc As SqlException
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "IsUnique_ColumnOrder"
            End With
        Catch Exc As Exception
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "IsUnique_ColumnOrder"
            End With
        Finally
            Command_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Proposes the next ColumnOrder for a pattern table as the current maximum plus one. Example:
    ''' orders 1, 2 and 5 give 6, and no rows give ISNULL(NULL,0)+1 = 1. Gaps are never reused, and
    ''' the number is only a proposal until a row is inserted with it.
    ''' </summary>
    Public Function Get_New_ColumnOrder(ByVal SK_CertificatePatternTables_ID_ As Int64) As Int64
        ' Starting at 1 means a failed query still returns 1, with the reason recorded in Err_.
        Dim Result_ As Int64 = 1
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQLC_ = ""
            SQLC_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' ISNULL covers a pattern table with no rows yet, where MAX returns NULL.
            SQLC_ &= "SELECT ISNULL(MAX(A.ColumnOrder),0) + 1" & vbNewLine
            SQLC_ &= "FROM " & TableName_ & " A" & vbNewLine
            SQLC_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            SQLC_ &= "AND (A." & SK_CertificatePatternTables_ID & " = @" & SK_CertificatePatternTables_ID & ")" & vbNewLine
            SQLC_ &= vbNewLine

            Cn_.Open() : Command_.Connection = Cn_ : Command_.CommandTimeout = 2000 : Command_.CommandType = Data.CommandType.Text : Command_.CommandText = SQLC_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTables_ID", SK_CertificatePatternTables_ID_)
            End With

            Result_ = CLng(GetNumericValue(Command_.ExecuteScalar, 1))

        Catch sqlExc As SqlException
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_New_ColumnOrder"
            End With
        Catch Exc As Exception
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_New_ColumnOrder"
            End With
        Finally
            Command_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Counts the direct children of a parent id in the current company, active or not, without
    ''' going deeper; Get_Count_Childs_Leaf uses a result of 0 to recognize a leaf.
    ''' </summary>
    Public Function Get_Count_Childs(ByVal SK_CertificatePatternTablesColumns_ID_ As Int64) As Integer
        Dim Result_ As Integer = 0
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand
        Try

            Dim SQLC_ = ""
            SQLC_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLC_ &= "SELECT COUNT(*)" & vbNewLine
            SQLC_ &= "FROM " & TableName_ & " A" & vbNewLine
            SQLC_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
            ' Only the parent column is compared, so children in any pattern table are counted.
            SQLC_ &= "AND (A." & SK_CertificatePatternTablesColumns_ID & " = @" & SK_CertificatePatternTablesColumns_ID & ")" & vbNewLine
            SQLC_ &= vbNewLine

            Cn_.Open() : Command_.Connection = Cn_ : Command_.CommandTimeout = 2000 : Command_.CommandType = Data.CommandType.Text : Command_.CommandText = SQLC_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificatePatternTablesColumns_ID", SK_CertificatePatternTablesColumns_ID_)
            End With

            Result_ = CInt(GetNumericValue(Command_.ExecuteScalar, 1))

        Catch sqlExc As SqlException
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Count_Childs"
            End With
        Catch Exc As Exception
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_Count_Childs"
            End With
        Finally
            Command_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Result_

    End Function
    ''' <summary>
    ''' Counts leaves below a parent at any depth by recursion: each direct child without children
    ''' adds 1, and each child with children adds its own leaf count. Example: parent 10 with
    ''' children 11 and 12, where 12 has children 13 and 14, gives 1 + 2 = 3. Every visited row
    ''' costs one Get_Count_Childs query and every parent row one Select_All_2 query, whereas
    ''' Select_LeafNodes_2 gets the leaf rows in one query.
    ''' </summary>
    Public Function Get_Count_Childs_Leaf(ByVal SK_CertificatePatternTablesColumns_ID_ As Int64) As Integer
        Dim Result_ As Integer = 0
        Try

            Dim Count_ = 0
            ' IsActive.All makes inactive children count too, and the empty Where_ adds no extra
            ' filter.
            With Select_All_2(ERP_Common.Enums.IsActive.All, SK_CertificatePatternTablesColumns_ID_, "")
                For i_ = 0 To .Rows.Count - 1
                    ' Each child's own RowID becomes the parent id for the next level down.
                    Dim RowID_ = CLng(GetNumericValue(.Rows(i_)(RowID), -1))
                    If Get_Count_Childs(RowID_) = 0 Then
                        Count_ += 1
                    Else
                        ' Recursion stops at rows without children; a cycle in the parent links
                        ' would never reach such a row and would keep recursing.
                        Count_ += Get_Count_Childs_Leaf(RowID_)
                    End If
                Next
            End With
            Result_ = Count_

        Catch sqlExc As SqlException
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                ' An error rethrown by Select_All_2 lands here after it has already filled Err_,
                ' so ErrRutine is overwritten with this method's name and the method returns 0
                ' rather than a partial count.
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ + "Get_Count_Childs_Leaf"
            End With
        Catch Exc As Exception
            '----------------------------------------------------------------------------------------------Error Found
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ + "Get_Count_Childs_Leaf"
            End With
        End Try

        Return Result_

    End Function


    ''' <summary>
    ''' Checks that the row still exists before an edit: clears Err_, reads the row and, on a miss,
    ''' stores a fixed message in ErrDesc and shows it through MsgErr when IsShowErrMsg_ is True.
    ''' Exceptions from Select_By_RowID are not caught here and reach the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        ' Clearing first makes a False result leave only this method's message in Err_, not one
        ' left over from an earlier call.
        PublicVariables.Err_.ClearErr()
        '-----------------------------------------------------------
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Result_ = True
        End If
        '-----------------------------------------------------------

        '----------------------------------------------------------------------------------------------Show Error Message
        If Result_ = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

        Return Result_
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit with a delete-specific message; it does not look at child
    ''' rows, which Get_Count_Childs can report.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        PublicVariables.Err_.ClearErr()
        '-----------------------------------------------------------
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Result_ = True
        End If
        '-----------------------------------------------------------

        '----------------------------------------------------------------------------------------------Show Error Message
        If Result_ = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

        Return Result_
    End Function

#End Region

End Class
End Namespace
