Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Namespace Archive
Public Class AR_ObjectToArchiveD
    ''' <summary>
    ''' Prefix for PublicVariables.Err_.ErrRutine: each catch block appends its method name, so a
    ''' failure in Insert_ is recorded as "ERP_DatabaseLayer.Archive.AR_ObjectToArchiveD.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_ObjectToArchiveD."
    Public Const TableName_ As String = "AR_ObjectToArchiveD"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AR_ObjectToArchive_ID As String = "AR_ObjectToArchive_ID"
    Public Const AR_ObjectToArchiveTypeColumns_ID As String = "AR_ObjectToArchiveTypeColumns_ID"
    Public Const FieldValue As String = "FieldValue"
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
    ''' Caller-owned connection and transaction. Only Insert_, Update_, Delete_ and
    ''' Delete_By_AR_ObjectToArchive_ID use them, and they never open, commit or close them. The
    ''' select and check methods open their own connection from PublicVariables.CnString instead.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property
#Region "Operationl Method"
    ''' <summary>
    ''' Lets the writes join a transaction the caller has already started on this connection, so
    ''' that detail rows are committed or rolled back together with the caller's other work.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Set the properties before calling a write
    ''' method; otherwise ExecuteNonQuery throws, the generic catch records the error, and the
    ''' method returns False.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Inserts one stored field value for an archive object. It returns True once ExecuteNonQuery
    ''' completes and False after any exception, with the details left in PublicVariables.Err_.
    ''' IsActive, UpdatedBy, the server date-times and RowUpdateVersion are not supplied here.
    ''' </summary>
    Public Function Insert_(ByVal AR_ObjectToArchive_ID_ As Int64, _
                         ByVal AR_ObjectToArchiveTypeColumns_ID_ As Int64, _
                         ByVal FieldValue_ As String, _
                         ByVal RowDesc_ As String, _
                         ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Res As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' Company and inserting user come from the session state in PublicVariables, not from
            ' the caller. The date and time are taken as formatted strings on the client.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' The two arrays are matched by position: the ith column name receives the ith value.
            ' Adding or reordering a column means editing both arrays in the same way.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _
             New Object() {GN_Company_ID, AR_ObjectToArchive_ID, AR_ObjectToArchiveTypeColumns_ID, FieldValue, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}, _
            New Object() {GN_Company_ID_, AR_ObjectToArchive_ID_, AR_ObjectToArchiveTypeColumns_ID_, FieldValue_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_})
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            Res = True
        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            ' Combines the VB Err.Number with SqlException.ErrorCode as text. For example,
            ' Err.Number 5 and ErrorCode -1 give "5/-1".
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Updates the editable fields of one row, chosen by RowID only; GN_Company_ID is not part of
    ''' the filter. It returns True even when no row matches, because only exceptions turn the
    ''' result to False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal FieldValue_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean
        Dim Res As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other values, these two carry SQL expression text behind a marker prefix:
            ' the server clock, and the current RowUpdateVersion plus one. They are not
            ' client-side values.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
            New Object() {FieldValue, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
            New Object() {FieldValue_, IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_} _
            , "(" & RowID & " = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' The builder's condition names @RowID, so this parameter must be added before
            ' execution. For example, RowID_ 42 updates only row 42.
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()
            Res = True
        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd.Dispose()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Deletes by RowID through the caller's connection and transaction. It returns True whenever
    ''' no exception occurs, whether or not a row existed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Res As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
             New Object() {RowID}, _
            New Object() {RowID_})
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            Res = True
        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Same pattern as Delete_, but keyed on the parent column. The rows removed are those matched
    ''' on AR_ObjectToArchive_ID, which clears the stored values of one archive object in a single
    ''' command.
    ''' </summary>
    Public Function Delete_By_AR_ObjectToArchive_ID(ByVal AR_ObjectToArchive_ID_ As Int64) As Boolean
        Dim Res As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
             New Object() {AR_ObjectToArchive_ID}, _
            New Object() {AR_ObjectToArchive_ID_})
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            Res = True
        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_By_AR_ObjectToArchive_ID"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_By_AR_ObjectToArchive_ID"
        Finally
            Cmd.Dispose()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Reads one row by RowID on its own connection, outside Transaction_, and with no company
    ''' filter. On failure it returns a DataTable named after the table with no columns and no rows,
    ''' which CanEdit and CanDelete read as "not found".
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Cn.Open()
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = Cmd
            DA.Fill(DS)
        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            Cmd.Dispose()
            DA.Dispose()
            ' Closes only what this method opened; the caller's Connection_ is untouched.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Fill produces no table if an exception stopped it, so this fallback keeps callers from
        ' indexing Tables(0) on an empty DataSet.
        If DS.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the detail rows of one archive object for the current company. It adds the
    ''' column-definition name and the inserting and updating user names as extra columns ending in
    ''' _N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal AR_ObjectToArchive_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim IsActiveStr As String = ""
            ' Any IsActive value other than the three handled leaves the filter empty, the same as
            ' All. OnlyActives, for example, appends "and (A.IsActive=1)".
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr = ""
                Case ERP_Common.Enums.IsActive.OnlyActives
                    IsActiveStr = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.OnlyNotActives
                    IsActiveStr = "and (A.IsActive=0)"
            End Select
            'SELECT 
            Dim Sql1_ As String = ""
            Sql1_ = Sql1_ & "SELECT A.*" & vbCrLf
            Sql1_ = Sql1_ & ",OTATC.RowName AS " & AR_ObjectToArchiveTypeColumns_ID & "_N" & vbCrLf
            Sql1_ = Sql1_ & ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql1_ = Sql1_ & ",U2.RowName AS UpdatedBy_N" & vbCrLf
            'FROM 
            Sql1_ = Sql1_ & "FROM " & TableName_ & " A " & vbCrLf
            ' LEFT JOINs keep a detail row even when its column definition or user row is missing;
            ' the matching _N column is then NULL.
            Sql1_ = Sql1_ & "LEFT JOIN AR_ObjectToArchiveTypeColumns OTATC ON A." & AR_ObjectToArchiveTypeColumns_ID & " = OTATC.RowID" & vbCrLf
            Sql1_ = Sql1_ & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql1_ = Sql1_ & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            'Where 
            Sql1_ = Sql1_ & "WHERE (1=1)" & vbCrLf
            Sql1_ = Sql1_ & "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Sql1_ = Sql1_ & "AND (A." & AR_ObjectToArchive_ID & " = @" & AR_ObjectToArchive_ID & ")" & vbCrLf
            Sql1_ = Sql1_ & "" & IsActiveStr & vbCrLf
            Dim SqlStr_ As String = ""
            ' READ UNCOMMITTED lets this read see rows that other transactions have not committed,
            ' and avoids waiting on their locks.
            SqlStr_ = SqlStr_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ = SqlStr_ & "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q, so Where_ filters on Q's output
            ' columns, including the _N aliases, rather than on A. Where_ must begin with AND, for
            ' example "AND FieldValue LIKE '%x%'". An empty Where_ adds no filter.
            SqlStr_ = SqlStr_ & "(" & Sql1_ & ")Q" & vbCrLf
            SqlStr_ = SqlStr_ & "WHERE (1=1) " & vbCrLf
            SqlStr_ = SqlStr_ & "" & Where_ & vbCrLf
            SqlStr_ = SqlStr_ & "" & vbCrLf
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr_
            With Cmd
                ' Company always comes from the session, so callers cannot read another company's
                ' rows through this method.
                .Parameters.AddWithValue("@" & GN_Company_ID & "", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AR_ObjectToArchive_ID & "", AR_ObjectToArchive_ID_)
            End With
            DA.SelectCommand = Cmd
            DA.Fill(DS)
        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Builds the entry grid for one archive object. It starts from every column definition of the
    ''' given archive type and attaches this object's stored value, if any, to each.
    ''' </summary>
    Public Function Select_For_ArchiveOperation(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal AR_ObjectToArchiveType_ID_ As Int64, ByVal AR_ObjectToArchive_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim IsActiveStr As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr = ""
                Case ERP_Common.Enums.IsActive.OnlyActives
                    IsActiveStr = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.OnlyNotActives
                    IsActiveStr = "and (A.IsActive=0)"
            End Select
            'SELECT 
            Dim Sql1_ As String = ""
            Sql1_ = Sql1_ & "SELECT " & vbCrLf
            Sql1_ = Sql1_ & "OTAD.RowID" & vbCrLf
            Sql1_ = Sql1_ & ",OTAD.FieldValue" & vbCrLf
            Sql1_ = Sql1_ & ",OTAD.RowDesc" & vbCrLf
            ' The alias AR_ObjectToArchiveTypeColumns_ID here holds the column definition's RowID,
            ' so it is filled even for columns that have no stored value yet.
            Sql1_ = Sql1_ & ",A.RowID AS " & AR_ObjectToArchiveTypeColumns_ID & "" & vbCrLf
            Sql1_ = Sql1_ & ",A.RowName AS " & AR_ObjectToArchiveTypeColumns_ID & "_N" & vbCrLf
            Sql1_ = Sql1_ & ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql1_ = Sql1_ & ",U2.RowName AS UpdatedBy_N" & vbCrLf
            'FROM 
            Sql1_ = Sql1_ & "FROM AR_ObjectToArchiveTypeColumns A " & vbCrLf
            ' The archive-object filter sits in the ON clause rather than WHERE, so unmatched
            ' column definitions still appear, with NULL OTAD.RowID, FieldValue and RowDesc. For a
            ' type with 3 columns and values saved for 2, the query returns 3 rows. Moving the
            ' filter to WHERE would drop the third row.
            Sql1_ = Sql1_ & "LEFT JOIN " & TableName_ & " OTAD ON A." & RowID & " = OTAD." & AR_ObjectToArchiveTypeColumns_ID & " AND OTAD." & AR_ObjectToArchive_ID & " = @" & AR_ObjectToArchive_ID & vbCrLf
            ' InsertedBy_N and UpdatedBy_N here are the users of the column-definition row A, not
            ' of the stored value.
            Sql1_ = Sql1_ & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql1_ = Sql1_ & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            'Where 
            Sql1_ = Sql1_ & "WHERE (1=1)" & vbCrLf
            Sql1_ = Sql1_ & "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            ' IsActiveStr is applied to A as well, so it filters column definitions, not stored
            ' values.
            Sql1_ = Sql1_ & "AND (A.AR_ObjectToArchiveType_ID = @AR_ObjectToArchiveType_ID)" & vbCrLf
            Sql1_ = Sql1_ & "" & IsActiveStr & vbCrLf
            Dim SqlStr_ As String = ""
            SqlStr_ = SqlStr_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ = SqlStr_ & "SELECT * FROM " & vbCrLf
            SqlStr_ = SqlStr_ & "(" & Sql1_ & ")Q" & vbCrLf
            SqlStr_ = SqlStr_ & "WHERE (1=1) " & vbCrLf
            SqlStr_ = SqlStr_ & "" & Where_ & vbCrLf
            SqlStr_ = SqlStr_ & "" & vbCrLf
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SqlStr_
            With Cmd
                .Parameters.AddWithValue("@" & GN_Company_ID & "", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AR_ObjectToArchive_ID & "", AR_ObjectToArchive_ID_)
                .Parameters.AddWithValue("@AR_ObjectToArchiveType_ID", AR_ObjectToArchiveType_ID_)
            End With
            DA.SelectCommand = Cmd
            DA.Fill(DS)
        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_ArchiveOperation"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_ArchiveOperation"
        Finally
            Cmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Returns True when no other row of the current company has the same column and archive
    ''' object, ignoring the row RowID_. When editing, pass the row's own RowID. For a row not yet
    ''' inserted, pass a RowID_ that matches no existing row, so nothing is excluded.
    ''' </summary>
    Public Function IsUnique_AR_ObjectToArchiveTypeColumns_ID(ByVal AR_ObjectToArchiveTypeColumns_ID_ As Int64, ByVal AR_ObjectToArchive_ID_ As Int64, ByVal RowID_ As Int64) As Boolean
        Dim Res As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try
            Dim SqlStr_ As String = ""
            SqlStr_ = SqlStr_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ = SqlStr_ & "SELECT COUNT(*) " & vbCrLf
            SqlStr_ = SqlStr_ & "FROM " & TableName_ & " A" & vbCrLf
            SqlStr_ = SqlStr_ & "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            SqlStr_ = SqlStr_ & "AND (A." & AR_ObjectToArchiveTypeColumns_ID & " = @" & AR_ObjectToArchiveTypeColumns_ID & ")" & vbCrLf
            SqlStr_ = SqlStr_ & "AND (A." & AR_ObjectToArchive_ID & " = @" & AR_ObjectToArchive_ID & ")" & vbCrLf
            SqlStr_ = SqlStr_ & "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
            SqlStr_ = SqlStr_ & "" & vbCrLf
            Cn.Open()
            With Cmd
                .Connection = Cn
                ' The timeout is in seconds, as SqlCommand.CommandTimeout defines it.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr_
                .Parameters.AddWithValue("@" & GN_Company_ID & "", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & AR_ObjectToArchiveTypeColumns_ID & "", AR_ObjectToArchiveTypeColumns_ID_)
                .Parameters.AddWithValue("@" & AR_ObjectToArchive_ID & "", AR_ObjectToArchive_ID_)
                .Parameters.AddWithValue("@" & RowID & "", RowID_)
                ' A count of 0 means unique. Any exception leaves Res False, so a failed check
                ' reads as "not unique".
                If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0D)) = 0 Then
                    Res = True
                Else
                    Res = False
                End If
            End With

        Catch SQLExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SQLExp.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_AR_ObjectToArchiveTypeColumns_ID"
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_AR_ObjectToArchiveTypeColumns_ID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Res
    End Function
    ''' <summary>
    ''' Only checks that the row still exists, using Select_By_RowID. The Persian message reports
    ''' that the selected record was not found and cannot be edited. The message is shown only when
    ''' IsShowErrMsg_ is True and the check fails.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Res As Boolean = False
        ' Clears errors left over from earlier calls, so that after a True result Err_ reflects
        ' only this check.
        PublicVariables.Err_.ClearErr()
        Dim DT_ As DataTable = Select_By_RowID(RowID_)
        ' A failed read inside Select_By_RowID also yields zero rows. In that case the not-found
        ' text replaces the ErrDesc it recorded, while its ErrNumber and ErrRutine stay.
        If DT_.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Res = True
        End If
        If (Not Res And IsShowErrMsg_) Then PublicVariables.Err_.MsgErr()
        Return Res
    End Function
    ''' <summary>
    ''' Mirrors CanEdit, but with the deletion wording. It checks existence only, not dependent
    ''' rows.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Res As Boolean = False
        PublicVariables.Err_.ClearErr()
        Dim DT_ As DataTable = Select_By_RowID(RowID_)
        If DT_.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Res = True
        End If
        If (Not Res And IsShowErrMsg_) Then PublicVariables.Err_.MsgErr()
        Return Res
    End Function
#End Region
End Class
End Namespace
