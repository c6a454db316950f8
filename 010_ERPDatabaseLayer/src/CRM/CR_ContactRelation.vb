Imports ERP_Common
Imports ERP_Common.Enums
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary
Imports ERP_DatabaseLayer.General
Imports WelmeviaLibrary.Common
Namespace CRM
''' <summary>
''' Wraps the CR_ContactRelation table, where each row links contact CR_Contact_ID_1 to contact
''' CR_Contact_ID_2 with a job title, a primary flag and a sort position, scoped to the current
''' company. Writes run on the caller's Connection and Transaction, while reads open their own
''' connection from CnString. Most methods record a failure in the Err_ fields and report it through
''' a False, -1 or empty result instead of an exception.
''' </summary>
Public Class CR_ContactRelation
    ''' <summary>
    ''' Joined with the method name into Err_.ErrRutine, so an error record names its routine, e.g.
    ''' "ERP_DatabaseLayer.CRM.CR_ContactRelation.Delete_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_ContactRelation."
#Region " Table Columns "
    ''' <summary>
    ''' These column-name constants are passed to SQL_Builder as the column lists of the insert,
    ''' update and delete commands, so each one must match the table's real column name exactly.
    ''' </summary>
    Public Const TableName_ As String = "CR_ContactRelation"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Contact_ID_1 As String = "CR_Contact_ID_1"
    Public Const CR_Contact_ID_2 As String = "CR_Contact_ID_2"
    Public Const JobTitle As String = "JobTitle"
    Public Const IsPrimary As String = "IsPrimary"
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
#Region " Class Level Variables "
    ''' <summary>
    ''' Set by the constructor or the property. Insert_, Update_, Update_SortIndex,
    ''' Update_IsPrimary_To_False and Delete_ attach it to their commands, so all writes made
    ''' through one instance share the caller's transaction, and the caller decides whether to
    ''' commit or roll back.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' Used only by the write methods, and never opened or closed here, so the caller must open it
    ''' before any write because ExecuteNonQuery needs an open connection.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' Can be changed between calls so that later writes on the same instance go to another
    ''' transaction.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return  Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return  Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property
#End Region
#Region " Standard Constructor "
    ''' <summary>
    ''' Binds the instance to the caller's connection and transaction. The read methods ignore both.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_  = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The select, Get_ and check methods still work
    ''' because they build their own connection, but write calls fail into their catch blocks and
    ''' return False until Connection is set.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Inserts one relation row. GN_Company_ID and InsertedBy come from the current company and
    ''' user, and the insert date and time come from FarsiDate.strFarsiDate and MyFormatTime, so
    ''' callers pass only the business fields. IsActive, the update fields and RowUpdateVersion are
    ''' not in the column list, so the database supplies their values. Returns True once
    ''' ExecuteNonQuery completes without an exception; on failure it returns False and Err_ holds
    ''' the message.
    ''' </summary>
    Public Function Insert_(ByVal CR_Contact_ID_1_ As Long, ByVal CR_Contact_ID_2_ As Long, ByVal JobTitle_ As String, ByVal IsPrimary_ As Boolean, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim SQLC As New SqlCommand
        Dim Inserted As Boolean = False
        Try
            Dim iGN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim iInsertedBy As Integer = CurrentUserInfo_.RowID
            Dim iFDateInsert As String = FarsiDate.strFarsiDate
            Dim iFTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' The two arrays are matched by position, with column i taking value i. Adding a
            ' column therefore means inserting the column and its value at the same index in both
            ' arrays.
            SQLC = WelmeviaSQL.SQL_Builder.Build_Insert_Command( _
                TableName_, _
                New Object() {GN_Company_ID, CR_Contact_ID_1, CR_Contact_ID_2, JobTitle, IsPrimary, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                New Object() {iGN_Company_ID, CR_Contact_ID_1_, CR_Contact_ID_2_, JobTitle_, IsPrimary_, SortIndex_, RowDesc_, iInsertedBy, iFDateInsert, iFTimeInsert, UniqueIdentifierValue_} _
            )
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            SQLC.ExecuteNonQuery()
            Inserted = True
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs after both success and failure and disposes the command SQL_Builder returned;
            ' the connection stays open because the caller owns it.
            SQLC.Dispose()
        End Try
        Return Inserted
    End Function

    ''' <summary>
    ''' Rewrites every editable field of the row with RowID_, including IsActive, and stamps
    ''' UpdatedBy and the update date and time. GN_Company_ID, InsertedBy and the insert stamps keep
    ''' their stored values. Returns True only when at least one row matched, so an unknown RowID_
    ''' gives False without this method setting Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal CR_Contact_ID_1_ As Long, ByVal CR_Contact_ID_2_ As Long, ByVal JobTitle_ As String, ByVal IsPrimary_ As Boolean, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim SQLC As New SqlCommand
        Dim Updated As Boolean = False
        Try
            Dim iUpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim iFDateUpdate As String = FarsiDate.strFarsiDate
            Dim iFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are SQL text, GETDATE() and (RowUpdateVersion + 1), tagged with the
            ' <<Sql_Keyword>> marker that SQL_Builder receives with them. They must keep the same
            ' positions as UpdateServerDateTime and RowUpdateVersion in the column array.
            Dim iUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim iRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command( _
                TableName_, _
                New Object() {IsActive, CR_Contact_ID_1, CR_Contact_ID_2, JobTitle, IsPrimary, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
                New Object() {IsActive_, CR_Contact_ID_1_, CR_Contact_ID_2_, JobTitle_, IsPrimary_, SortIndex_, RowDesc_, iUpdatedBy, iFDateUpdate, iFTimeUpdate, iUpdateServerDateTime, iRowUpdateVersion}, _
                "(RowID = @RowID)" _
            )
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            ' The WHERE text given to the builder names @RowID, so this parameter has to be added
            ' before ExecuteNonQuery or the statement cannot run.
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            ' An affected-row count of zero, meaning no row has this RowID, leaves Updated False.
            If SQLC.ExecuteNonQuery > 0 Then Updated = True
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            SQLC.Dispose()
        End Try
        Return Updated
    End Function

    ''' <summary>
    ''' Changes only SortIndex of one row. Unlike Update_, it does not stamp UpdatedBy, the update
    ''' time or RowUpdateVersion, so reordering leaves the row's edit stamps unchanged. Returns True
    ''' only if a row matched RowID_.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
        Dim SQLC As New SqlCommand
        Dim Updated As Boolean = False
        Try
            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command( _
                TableName_, _
                New Object() {SortIndex}, _
                New Object() {SortIndex_}, _
                "(RowID = @RowID)" _
            )
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            If SQLC.ExecuteNonQuery > 0 Then Updated = True
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Finally
            SQLC.Dispose()
        End Try
        Return Updated
    End Function

    ''' <summary>
    ''' Sets IsPrimary to False on every relation row whose first contact is CR_Contact_ID_1_. A
    ''' caller can run it before marking one row primary with Insert_ or Update_ on the same
    ''' transaction. The affected-row count is not checked, so it returns True whenever the
    ''' statement runs, even if no rows matched.
    ''' </summary>
    Public Function Update_IsPrimary_To_False(ByVal CR_Contact_ID_1_ As Long) As Boolean
        Dim SQLC As New SqlCommand
        Dim Updated As Boolean = False
        Try
            SQLC = WelmeviaSQL.SQL_Builder.Build_Update_Command( _
                TableName_, _
                New Object() {IsPrimary}, _
                New Object() {False}, _
                "(CR_Contact_ID_1 = @CR_Contact_ID_1)" _
            )
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            SQLC.Parameters.AddWithValue("@CR_Contact_ID_1", CR_Contact_ID_1_)
            SQLC.ExecuteNonQuery()
            Updated = True
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
        Finally
            SQLC.Dispose()
        End Try
        Return Updated
    End Function

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_, passing RowID as the only column and value to
    ''' SQL_Builder, and returns True only when a row was removed. It makes no existence, right or
    ''' ownership check; those checks are in CanDelete, which has to be called before this method
    ''' when they are wanted.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim SQLC As New SqlCommand
        Dim Deleted As Boolean = False
        Try
            SQLC = WelmeviaSQL.SQL_Builder.Build_Delete_Command( _
                TableName_, _
                New Object() {RowID}, _
                New Object() {RowID_} _
            )
            SQLC.Connection = Connection_
            SQLC.Transaction = Transaction_
            If SQLC.ExecuteNonQuery > 0 Then Deleted = True
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            SQLC.Dispose()
        End Try
        Return Deleted
    End Function

    ''' <summary>
    ''' Reads all columns of one row by RowID on a new connection, outside the caller's transaction
    ''' and with no company filter. If the query fails, Fill never adds a table, so the caller gets
    ''' an empty DataTable, the same as for a missing RowID. CanEdit and CanDelete depend on that
    ''' row count.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim MyDataset As New DataSet
        Dim MyDataAdapter As New SqlDataAdapter
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Cn.Open()
            SQLC = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command( _
                TableName_, _
                "RowID = @RowID" _
            )
            SQLC.Connection = Cn
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            MyDataAdapter.SelectCommand = SQLC
            MyDataAdapter.Fill(MyDataset)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            SQLC.Dispose()
            MyDataAdapter.Dispose()
            ' Closes the connection only if Open succeeded; when Open itself threw, the connection
            ' is already closed.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Tables.Count is zero only when Fill did not run, for example when Open or the query
        ' failed. A query that matches no row still produces one empty table.
        If MyDataset.Tables.Count = 0 Then Return New DataTable
        Return MyDataset.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the relations of one first contact in the current company. LEFT JOINs add the code and
    ''' name of both contacts and the names of the inserting and updating users, so a row whose
    ''' contact or user is missing still appears, with NULL in those columns. IsActive_ selects all,
    ''' active or inactive rows, and Where_ and SortFileds_ are appended as SQL text to an outer
    ''' query over the joined result.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As IsActive, ByVal CR_Contact_ID_1_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim MyDataset As New DataSet
        Dim MyDataAdapter As New SqlDataAdapter
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrIsActive As String = ""
            ' Example: IsActive.Yes appends "and (A.IsActive=1)" after the contact filter, while
            ' ALL appends an empty string and so adds no filter. A value outside the three cases
            ' also leaves the string empty.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.ALL
                    StrIsActive = ""
                Case ERP_Common.Enums.IsActive.Yes
                    StrIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    StrIsActive = "and (A.IsActive=0)"
            End Select
            Dim StrSQL_Main As String = ""
            StrSQL_Main &= "SELECT A.*" & vbCrLf
            StrSQL_Main &= ",CO1.RowCode AS CR_Contact_ID_1_C" & vbCrLf
            StrSQL_Main &= ",CO1.RowName AS CR_Contact_ID_1_N" & vbCrLf
            StrSQL_Main &= ",CO2.RowCode AS CR_Contact_ID_2_C" & vbCrLf
            StrSQL_Main &= ",CO2.RowName AS CR_Contact_ID_2_N" & vbCrLf
            StrSQL_Main &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            StrSQL_Main &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            StrSQL_Main &= "FROM CR_ContactRelation A " & vbCrLf
            StrSQL_Main &= "LEFT JOIN CR_Contact CO1 ON A.CR_Contact_ID_1 = CO1.RowID" & vbCrLf
            StrSQL_Main &= "LEFT JOIN CR_Contact CO2 ON A.CR_Contact_ID_2 = CO2.RowID" & vbCrLf
            StrSQL_Main &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            StrSQL_Main &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every later condition, including StrIsActive, start with AND
            ' without checking whether it is the first.
            StrSQL_Main &= "WHERE (1=1)" & vbCrLf
            StrSQL_Main &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSQL_Main &= "AND (A.CR_Contact_ID_1 = @CR_Contact_ID_1)" & vbCrLf
            StrSQL_Main &= StrIsActive & vbCrLf
            Dim StrSQL_Final As String = ""
            ' READ UNCOMMITTED keeps the read from waiting on locks held by other transactions. It
            ' can therefore return rows that another transaction, including one the caller still
            ' has open on Connection, has not yet committed.
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as the derived table Q means Where_ and SortFileds_ refer to Q's
            ' output column names. For example, Where_ = "AND (CR_Contact_ID_2_N LIKE N'A%')"
            ' filters on the joined name. Where_ must be empty or begin with AND because it
            ' follows WHERE (1=1).
            StrSQL_Final &= "(" & StrSQL_Main & ")Q" & vbCrLf
            StrSQL_Final &= "WHERE (1=1) " & vbCrLf
            StrSQL_Final &= Where_ & vbCrLf
            ' An empty or blank SortFileds_ falls back to ascending SortIndex. If SortFileds_ is
            ' Nothing, Trim throws, and the catch turns that into an empty result.
            If SortFileds_.Trim.Length > 0 Then
                StrSQL_Final &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                StrSQL_Final &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            StrSQL_Final &= vbCrLf

            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            With SQLC
                ' The company comes from CurrentCompanyInfo_ at call time, not from a parameter,
                ' so the list always follows the company that is current when the method runs.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID_1", CR_Contact_ID_1_)
            End With
            MyDataAdapter.SelectCommand = SQLC
            MyDataAdapter.Fill(MyDataset)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            SQLC.Dispose()
            MyDataAdapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If MyDataset.Tables.Count = 0 Then Return New DataTable
        Return MyDataset.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the rows of the first contact that are flagged primary, filtered by IsActive_ and
    ''' Where_, with the same joined names as Select_All but no ORDER BY, so when several rows are
    ''' flagged their order is not fixed. Unlike most methods here, it records the error in Err_ and
    ''' then rethrows it, so callers get an exception rather than an empty table.
    ''' </summary>
    Public Function Select_Contact_Primary_Record(ByVal IsActive_ As IsActive, ByVal CR_Contact_ID_1_ As Long, ByVal Where_ As String) As DataTable
        Dim MyDataset As New DataSet
        Dim MyDataAdapter As New SqlDataAdapter
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrIsActive As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.ALL
                    StrIsActive = ""
                Case ERP_Common.Enums.IsActive.Yes
                    StrIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    StrIsActive = "and (A.IsActive=0)"
            End Select
            Dim StrSQL_Main As String = ""
            StrSQL_Main &= "SELECT A.*" & vbCrLf
            StrSQL_Main &= ",CO1.RowCode AS CR_Contact_ID_1_C" & vbCrLf
            StrSQL_Main &= ",CO1.RowName AS CR_Contact_ID_1_N" & vbCrLf
            StrSQL_Main &= ",CO2.RowCode AS CR_Contact_ID_2_C" & vbCrLf
            StrSQL_Main &= ",CO2.RowName AS CR_Contact_ID_2_N" & vbCrLf
            StrSQL_Main &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            StrSQL_Main &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            StrSQL_Main &= "FROM CR_ContactRelation A " & vbCrLf
            StrSQL_Main &= "LEFT JOIN CR_Contact CO1 ON A.CR_Contact_ID_1 = CO1.RowID" & vbCrLf
            StrSQL_Main &= "LEFT JOIN CR_Contact CO2 ON A.CR_Contact_ID_2 = CO2.RowID" & vbCrLf
            StrSQL_Main &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            StrSQL_Main &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            StrSQL_Main &= "WHERE (1=1)" & vbCrLf
            StrSQL_Main &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSQL_Main &= "AND (A.CR_Contact_ID_1 = @CR_Contact_ID_1)" & vbCrLf
            ' SQL Server converts the string 'True' to bit 1 for this comparison, so the condition
            ' matches IsPrimary = 1.
            StrSQL_Main &= "AND (A.IsPrimary = 'True')" & vbCrLf
            StrSQL_Main &= StrIsActive & vbCrLf
            Dim StrSQL_Final As String = ""
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT * FROM " & vbCrLf
            StrSQL_Final &= "(" & StrSQL_Main & ")Q" & vbCrLf
            StrSQL_Final &= "WHERE (1=1) " & vbCrLf
            StrSQL_Final &= Where_ & vbCrLf
            StrSQL_Final &= vbCrLf

            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID_1", CR_Contact_ID_1_)
            End With
            MyDataAdapter.SelectCommand = SQLC
            MyDataAdapter.Fill(MyDataset)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
            ' Throw passes the original exception on after Err_ is filled. The Return at the end
            ' is therefore reached only after a successful Fill, when Tables(0) exists.
            Throw
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
            Throw
        Finally
            SQLC.Dispose()
            MyDataAdapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return MyDataset.Tables(0)
    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for the first contact's relations, ordered by SortIndex
    ''' unless SortFileds_ gives another order. These are the two values Update_SortIndex takes.
    ''' Because Q exposes only these two columns, Where_ and SortFileds_ can name only RowID and
    ''' SortIndex. Errors are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As IsActive, ByVal CR_Contact_ID_1_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim MyDataset As New DataSet
        Dim MyDataAdapter As New SqlDataAdapter
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrIsActive As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.ALL
                    StrIsActive = ""
                Case ERP_Common.Enums.IsActive.Yes
                    StrIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    StrIsActive = "and (A.IsActive=0)"
            End Select
            Dim StrSQL_Main As String = ""
            StrSQL_Main &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            StrSQL_Main &= "FROM CR_ContactRelation A " & vbCrLf
            StrSQL_Main &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            StrSQL_Main &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            StrSQL_Main &= "WHERE (1=1)" & vbCrLf
            StrSQL_Main &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSQL_Main &= "AND (A.CR_Contact_ID_1 = @CR_Contact_ID_1)" & vbCrLf
            StrSQL_Main &= StrIsActive & vbCrLf
            Dim StrSQL_Final As String = ""
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT * FROM " & vbCrLf
            StrSQL_Final &= "(" & StrSQL_Main & ")Q" & vbCrLf
            StrSQL_Final &= "WHERE (1=1) " & vbCrLf
            StrSQL_Final &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                StrSQL_Final &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                StrSQL_Final &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            StrSQL_Final &= vbCrLf

            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID_1", CR_Contact_ID_1_)
            End With
            MyDataAdapter.SelectCommand = SQLC
            MyDataAdapter.Fill(MyDataset)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Finally
            SQLC.Dispose()
            MyDataAdapter.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return MyDataset.Tables(0)
    End Function

    ''' <summary>
    ''' Computes the next sort position for the first contact as the highest stored SortIndex plus
    ''' one, counting active and inactive rows alike. For example, stored positions 1, 2 and 5 give
    ''' 6, and no rows give ISNULL(NULL, 0) + 1 = 1. It runs on its own connection outside the
    ''' caller's transaction and returns 1 if the query fails, because GetIt starts at 1.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Contact_ID_1_ As Long) As Decimal
        Dim GetIt As Long = 1
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrSQL_Final As String = ""
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            StrSQL_Final &= "FROM CR_ContactRelation A" & vbCrLf
            StrSQL_Final &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSQL_Final &= "AND (A.CR_Contact_ID_1 = @CR_Contact_ID_1)" & vbCrLf
            StrSQL_Final &= vbCrLf
            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID_1", CR_Contact_ID_1_)
            End With
            ' GetNumericValue is given 1 as its fallback, the same as GetIt's starting value.
            GetIt = WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, 1)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Finally
            SQLC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return GetIt
    End Function

    ''' <summary>
    ''' Looks up the first contact of one relation row by RowID, with no company filter. The result
    ''' stays -1 when the query throws, and -1 is also the fallback passed to GetNumericValue.
    ''' </summary>
    Public Function Get_CR_Contact_ID_1(ByVal RowID_ As Long) As Long
        Dim GetIt As Long = -1
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrSQL_Final As String = ""
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT A.CR_Contact_ID_1 " & vbCrLf
            StrSQL_Final &= "FROM CR_ContactRelation A" & vbCrLf
            StrSQL_Final &= "WHERE (A.RowID = @RowID)" & vbCrLf
            StrSQL_Final &= vbCrLf
            Cn.Open()
            SQLC.Connection = Cn
            ' CommandTimeout is measured in seconds, so this lookup can wait up to 2000 seconds
            ' before a timeout error.
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            GetIt = WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, -1)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID_1"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID_1"
        Finally
            SQLC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return GetIt
    End Function

    ''' <summary>
    ''' Works like Get_CR_Contact_ID_1 but returns the second contact, with the same -1 result on
    ''' failure.
    ''' </summary>
    Public Function Get_CR_Contact_ID_2(ByVal RowID_ As Long) As Long
        Dim GetIt As Long = -1
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrSQL_Final As String = ""
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT A.CR_Contact_ID_2 " & vbCrLf
            StrSQL_Final &= "FROM CR_ContactRelation A" & vbCrLf
            StrSQL_Final &= "WHERE (A.RowID = @RowID)" & vbCrLf
            StrSQL_Final &= vbCrLf
            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            GetIt = WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, -1)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID_2"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID_2"
        Finally
            SQLC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return GetIt
    End Function

    ''' <summary>
    ''' Returns True when no other row in the current company links the same ordered pair,
    ''' CR_Contact_ID_1_ to CR_Contact_ID_2_. RowID_ is excluded so that an edited row does not
    ''' collide with itself. For a new row, any RowID_ that matches no stored row checks the pair
    ''' against all rows. Example: with stored row 10 linking 5 to 7, checking (5, 7, 10) counts 0
    ''' and gives True, (5, 7, 0) counts 1 and gives False, and (7, 5, 0) gives True because pair
    ''' order matters. A failed query gives False.
    ''' </summary>
    Public Function IsUnique_CR_Contact_ID_1(ByVal CR_Contact_ID_1_ As Long, ByVal CR_Contact_ID_2_ As Long, ByVal RowID_ As Long) As Boolean
        Dim GetIt As Boolean = False
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrSQL_Final As String = ""
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT COUNT(*) " & vbCrLf
            StrSQL_Final &= "FROM CR_ContactRelation A" & vbCrLf
            StrSQL_Final &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSQL_Final &= "AND (A.CR_Contact_ID_1 = @CR_Contact_ID_1)" & vbCrLf
            StrSQL_Final &= "AND (A.CR_Contact_ID_2 = @CR_Contact_ID_2)" & vbCrLf
            StrSQL_Final &= "AND (A.RowID <> @RowID)" & vbCrLf
            StrSQL_Final &= vbCrLf
            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            With SQLC
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Contact_ID_1", CR_Contact_ID_1_)
                .Parameters.AddWithValue("@CR_Contact_ID_2", CR_Contact_ID_2_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' COUNT(*) always returns one value. It is converted to Long, and only zero means
            ' unique.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, 0)) = 0 Then GetIt = True Else GetIt = False
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Contact_ID_1"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Contact_ID_1"
        Finally
            SQLC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return GetIt
    End Function

    ''' <summary>
    ''' Returns the user RowID stored in InsertedBy for one row, or -1 when the query fails. CanEdit
    ''' and CanDelete compare this value with the current user's RowID to decide ownership.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Long) As Long
        Dim GetIt As Long = -1
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SQLC As New SqlCommand
        Try
            Dim StrSQL_Final As String = ""
            StrSQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSQL_Final &= "SELECT A.InsertedBy " & vbCrLf
            StrSQL_Final &= "FROM CR_ContactRelation A" & vbCrLf
            StrSQL_Final &= "WHERE (A.RowID = @RowID)" & vbCrLf
            StrSQL_Final &= vbCrLf
            Cn.Open()
            SQLC.Connection = Cn
            SQLC.CommandTimeout = 2000
            SQLC.CommandType = CommandType.Text
            SQLC.CommandText = StrSQL_Final
            SQLC.Parameters.AddWithValue("@RowID", RowID_)
            GetIt = WelmeviaValidation.Validating.GetNumericValue(SQLC.ExecuteScalar, -1)
        Catch ERP As SqlException
            Err_.ErrDesc = ERP.Message
            Err_.ErrNumber = Err.Number & "/" & ERP.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Catch SqlErr As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Finally
            SQLC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return GetIt
    End Function

    ''' <summary>
    ''' Decides whether the current user may edit the row. The row must exist, and the user must
    ''' either pass General.Functions.IsAccess for 98002 or be the user who inserted it. Err_ is
    ''' cleared first so that the description left afterwards belongs to this check, and when
    ''' IsShowErrMsg_ is True a refusal is also shown through Err_.MsgErr.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        Err_.ClearErr()
        ' A failed read also returns zero rows, so a database error is reported with this
        ' not-found description, which replaces whatever Select_By_RowID wrote to Err_.ErrDesc.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf Not General.Functions.IsAccess(98002, False) AndAlso Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID Then
            ' The ownership text is written only while the description is still empty, so an error
            ' message from Get_InsertedBy is kept rather than overwritten.
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز ویرایش مخاطب های سایر کاربرها را ندارید"
        Else
            CanEdit = True
        End If
        ' The function name acts as its return variable. It stays False from the first line unless
        ' the Else branch ran.
        If Not CanEdit And IsShowErrMsg_ Then Err_.MsgErr()
    End Function

    ''' <summary>
    ''' Applies the same checks as CanEdit for deletion, with 98005 passed to IsAccess instead of
    ''' 98002. Delete_ makes none of these checks itself.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        Err_.ClearErr()
        ' As in CanEdit, a failed read is reported the same way as a missing row.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf Not General.Functions.IsAccess(98005, False) AndAlso Get_InsertedBy(RowID_) <> CurrentUserInfo_.RowID Then
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز حذف مخاطب های سایر کاربرها را ندارید"
        Else
            CanDelete = True
        End If
        If Not CanDelete And IsShowErrMsg_ Then Err_.MsgErr()
    End Function

End Class 'CR_ContactRelation
End Namespace 'ERP_DatabaseLayer.CRM
