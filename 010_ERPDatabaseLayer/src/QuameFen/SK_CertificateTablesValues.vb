Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace QuameFen
''' <summary>
''' Stores and reads the cell values of certificate tables in SQL Server, one record per column per
''' row order, scoped to the current company taken from CurrentCompanyInfo_. Insert_,
''' Update_ColumnValue and both deletes run on the Connection and Transaction that the caller
''' supplies, so the caller opens that connection, starts any transaction and ends it. The select
''' and Get_ methods instead open their own connection from CnString and close it in Finally. Each
''' method catches its exceptions, records description, number and routine in Err_, and returns
''' False, Nothing or -1, so callers check the result first and then read Err_.
''' </summary>
Public Class SK_CertificateTablesValues

    ''' <summary>
    ''' Prefix joined with the method name into Err_.ErrRutine, so a recorded error names the
    ''' routine it came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificateTablesValues."

#Region " Table Variables "
    ''' <summary>
    ''' Table and column names used in the SQL_Builder field arrays below; each must match the
    ''' database column exactly, since they are passed as plain field-name strings.
    ''' </summary>
    Public Const TableName_ As String = "SK_CertificateTablesValues"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SK_CertificateTablesColumns_ID As String = "SK_CertificateTablesColumns_ID"
    Public Const RowOrder As String = "RowOrder"
    Public Const ColumnIndex As String = "ColumnIndex"
    Public Const ColumnValue As String = "ColumnValue"
    Public Const IsMerged As String = "IsMerged"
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

#Region " Properties "
    ''' <summary>
    ''' Shared by every write method; it may stay Nothing, and then commands run outside any
    ''' transaction, which ADO.NET accepts only while the connection has no open transaction of its
    ''' own.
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
    ''' Connection for the write methods only; it must already be open when Insert_,
    ''' Update_ColumnValue or a delete is called, because none of them opens it.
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
#End Region

#Region "New"

    ''' <summary>
    ''' The transaction must belong to this same connection, or ExecuteNonQuery throws, and the
    ''' write methods turn that into a False result with the error in Err_.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; the write methods then fail into Err_ with a
    ''' False result unless Connection is set first, while the select and Get_ methods still work
    ''' because they open their own connection.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region "Insert"

    ''' <summary>
    ''' Writes one cell: the value at ColumnIndex_ in row RowOrder_ of the given table column,
    ''' stamped with the current company, the current user as InsertedBy, the date from strFarsiDate
    ''' and the time from MyFormatTime. Returns True once ExecuteNonQuery completes without an
    ''' exception, whatever row count it reports.
    ''' </summary>
    Public Function Insert_(ByVal SK_CertificateTablesColumns_ID_ As Long, ByVal RowOrder_ As Integer, ByVal ColumnIndex_ As Integer _
                            , ByVal ColumnValue_ As String, ByVal IsMerged_ As Boolean, ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False

        Dim cmd As New SqlClient.SqlCommand()

        Try
            Dim UserCompany_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim User_ID_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' FieldNames_ and FieldValues_ are parallel arrays paired by position, eleven entries
            ' each; a new column needs its name and its value at the same index in both, or values
            ' land in the wrong columns.
            Dim FieldNames_ As Object() = {GN_Company_ID, SK_CertificateTablesColumns_ID, RowOrder, ColumnIndex, ColumnValue _
                                           , IsMerged, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim FieldValues_ As Object() = {UserCompany_ID_, SK_CertificateTablesColumns_ID_, RowOrder_, ColumnIndex_, ColumnValue_ _
                                            , IsMerged_, RowDesc_, User_ID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created above; connection
            ' and transaction are attached afterwards, so the builder needs neither.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldNames_, FieldValues_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.ExecuteNonQuery()

            Return True
        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' By now cmd refers to the command the builder returned, so that is the one disposed.
            cmd.Dispose()
        End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Changes only the text of one cell, addressed by RowID, and stamps UpdatedBy, the update date
    ''' and time, the server time and the row version. Returns True only when at least one row was
    ''' updated; a RowID that matches nothing gives False with no new entry in Err_.
    ''' </summary>
    Public Function Update_ColumnValue(ByVal RowID_ As Long, ByVal ColumnValue_ As String) As Boolean
        Update_ColumnValue = False

        Dim cmd As New SqlCommand()

        Try
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()

            ' These two values are SQL expressions, GETDATE() and RowUpdateVersion + 1, tagged
            ' with the <<Sql_Keyword>> prefix instead of being data; when the expression runs on
            ' the server, a row at version 3 is written back as 4.
            Const UpdateServerDateTime_Keyword_ As String = "<<Sql_Keyword>> GETDATE() "

            Const RowUpdateVersion_Keyword_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Names and values again pair by position: the fifth and sixth entries must stay
            ' aligned with the two keyword constants.
            Dim FieldNames_ As Object() = {ColumnValue _
                                           , UpdatedBy _
                                           , FDateUpdate, FTimeUpdate, UpdateServerDateTime _
                                           , RowUpdateVersion}


            Dim FieldValues_ As Object() = {ColumnValue_ _
                                            , UpdatedBy_ _
                                            , FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_Keyword_ _
                                            , RowUpdateVersion_Keyword_}

            ' The filter text names @RowID, and the matching parameter is added after the builder
            ' returns; renaming one without the other leaves the server with an undeclared
            ' variable and the call fails.
            cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames_, FieldValues_, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' ExecuteNonQuery reports affected rows, so 0 means the RowID was not found and falls
            ' through to the False set on entry.
            If cmd.ExecuteNonQuery() > 0 Then
                Return True
            End If


        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_ColumnValue"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_ColumnValue"
        Finally
            cmd.Dispose()
        End Try
    End Function


#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes one record by RowID through SQL_Builder, with RowID as the only field and the
    ''' argument as its value; returns True only if a row was actually removed, so deleting an
    ''' already removed row gives False and leaves Err_ unchanged.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False

        Dim cmd As New SqlClient.SqlCommand()

        Try
            Dim FieldNames_ As Object() = {RowID}
            Dim FieldValues_ As Object() = {RowID_}

            cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldNames_, FieldValues_)


            ' Attached after building, as in Insert_, so the delete is part of the caller's
            ' transaction and is undone if the caller rolls that transaction back.
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_


            If cmd.ExecuteNonQuery() > 0 Then
                Return True
            End If


        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes every value of a whole certificate table in one statement: the subquery gathers the
    ''' RowIDs of that table's columns, and the outer filter keeps the delete inside the current
    ''' company. Unlike Delete_, it returns True even when nothing matched, so a table without
    ''' values still counts as cleared.
    ''' </summary>
    Public Function Delete_By_SK_CertificateTables_ID(ByVal SK_CertificateTables_ID_ As Long) As Boolean
        Delete_By_SK_CertificateTables_ID = False

        Dim cmd As New SqlClient.SqlCommand()

        Try
            Dim Sql As String = ""

            Sql &= "DELETE SK_CertificateTablesValues " & vbCrLf
            Sql &= "WHERE (GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql &= "AND (SK_CertificateTablesColumns_ID IN (SELECT CTC.RowID FROM SK_CertificateTablesColumns CTC WHERE CTC.SK_CertificateTables_ID = @SK_CertificateTables_ID) )" & vbCrLf
            Sql &= vbCrLf

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Allows up to 300 seconds, as one call can remove every cell of a large table.
            cmd.CommandTimeout = 300
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql

            ' Both values go in as parameters, so the table ID is never spliced into the SQL text.
            With cmd.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
            End With

            cmd.ExecuteNonQuery()


            Return True


        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_By_SK_CertificateTables_ID"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_By_SK_CertificateTables_ID"
        Finally
            cmd.Dispose()
        End Try
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Reads every column of one record on a fresh connection from CnString rather than the shared
    ''' Connection, so it is not part of the caller's transaction. The filter has no company
    ''' condition, and on error the result is Nothing, which CanEdit and CanDelete rely on.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim sqlDataAdapter_ As New SqlClient.SqlDataAdapter
        Dim dtSet As New DataSet
        Dim cn_ As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand()

        Try
            cn_.Open()

            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn_
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            sqlDataAdapter_.SelectCommand = cmd
            sqlDataAdapter_.Fill(dtSet)

            ' Fill adds a table for the SELECT even when no row matches, so an unknown RowID gives
            ' an empty table rather than Nothing.
            Return dtSet.Tables(0)
        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            cmd.Dispose()
            sqlDataAdapter_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns all cells of one certificate table with the column's ColumnOrder and the names of
    ''' the inserting and updating users. The query is wrapped as derived table Q so Where_ can
    ''' filter on those joined columns; Where_ follows WHERE (1=1), so it must be empty or start
    ''' with AND, for example "AND RowOrder = 2".
    ''' </summary>
    Public Function Select_All(ByVal SK_CertificateTables_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim sqlDataAdapter_ As New SqlClient.SqlDataAdapter
        Dim dtSet As New DataSet
        Dim cn_ As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand()

        Try

            Dim SubSql_ As String = ""

            SubSql_ &= "SELECT A.*" & vbCrLf
            SubSql_ &= ",CTC.ColumnOrder" & vbCrLf
            SubSql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SubSql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SubSql_ &= "FROM SK_CertificateTablesValues A " & vbCrLf
            ' Although this is a LEFT JOIN, the later test on CTC.SK_CertificateTables_ID drops
            ' any value whose column row is missing, since NULL never equals the parameter.
            SubSql_ &= "LEFT JOIN SK_CertificateTablesColumns CTC ON A.SK_CertificateTablesColumns_ID = CTC.RowID" & vbCrLf
            SubSql_ &= "LEFT JOIN SK_CertificateTables CT ON CTC.SK_CertificateTables_ID = CT.RowID" & vbCrLf
            ' U1 and U2 are left joins, so a value whose user row is gone still appears, with a
            ' NULL name.
            SubSql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SubSql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SubSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SubSql_ &= "AND (CTC.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & vbCrLf
            SubSql_ &= vbCrLf

            Dim Sql As String = ""

            ' READ UNCOMMITTED lets this separate connection read rows another transaction has
            ' written but not committed, including the caller's open transaction on Connection,
            ' and it does not wait on their locks.
            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT * FROM " & vbCrLf
            Sql &= "(" & SubSql_ & ")Q" & vbCrLf
            Sql &= "WHERE (1=1) " & vbCrLf
            Sql &= Where_ & vbCrLf
            Sql &= vbCrLf

            cn_.Open()
            cmd.Connection = cn_
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql
            With cmd.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
            End With


            sqlDataAdapter_.SelectCommand = cmd
            sqlDataAdapter_.Fill(dtSet)

            ' Tables(0) is the SELECT's result; the SET statement returns no rows, so it adds no
            ' table.
            Return dtSet.Tables(0)
        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            cmd.Dispose()
            sqlDataAdapter_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function

    ''' <summary>
    ''' Lists distinct pairs of cell text and column caption across all certificate tables of the
    ''' current company: the same text under captions A and B gives two rows, while the same text
    ''' twice under one caption gives one. Where_ filters Q on ColumnValue or ColumnCaption and must
    ''' be empty or start with AND.
    ''' </summary>
    Public Function Search_ColumnValue(ByVal Where_ As String) As DataTable

        Dim sqlDataAdapter_ As New SqlClient.SqlDataAdapter
        Dim dtSet As New DataSet
        Dim cn_ As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand()

        Try

            Dim SubSql_ As String = ""
            SubSql_ &= "SELECT DISTINCT A.ColumnValue" & vbCrLf
            ' A value whose column row is missing still appears here, with a NULL ColumnCaption,
            ' because no later condition tests CTC.
            SubSql_ &= ",CTC.ColumnCaption" & vbCrLf
            SubSql_ &= "FROM SK_CertificateTablesValues A " & vbCrLf
            SubSql_ &= "LEFT JOIN SK_CertificateTablesColumns CTC ON A.SK_CertificateTablesColumns_ID = CTC.RowID" & vbCrLf
            SubSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SubSql_ &= vbCrLf

            Dim Sql As String = ""

            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT * FROM " & vbCrLf
            Sql &= "(" & SubSql_ & ")Q" & vbCrLf
            Sql &= "WHERE (1=1) " & vbCrLf
            Sql &= Where_ & vbCrLf
            Sql &= vbCrLf

            cn_.Open()
            cmd.Connection = cn_
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            sqlDataAdapter_.SelectCommand = cmd
            sqlDataAdapter_.Fill(dtSet)

            Return dtSet.Tables(0)
        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_ColumnCaption"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_ColumnCaption"
        Finally
            cmd.Dispose()
            sqlDataAdapter_.Dispose()
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

    End Function


#End Region

#Region "Util"

    ''' <summary>
    ''' Finds the RowID of a column's cell at a given row order in the current company. If several
    ''' records share that column and row order, ExecuteScalar returns the RowID from the first row
    ''' the server delivers, which without ORDER BY is not fixed.
    ''' </summary>
    Public Function Get_RowID(ByVal SK_CertificateTablesColumns_ID_ As Long, ByVal RowOrder_ As Integer) As Long
        Get_RowID = -1

        Dim cn_ As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand()

        Try
            Dim Sql As String = ""

            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT A.RowID" & vbCrLf
            Sql &= "FROM SK_CertificateTablesValues A" & vbCrLf
            Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql &= "AND (A.SK_CertificateTablesColumns_ID = @SK_CertificateTablesColumns_ID)" & vbCrLf
            Sql &= "AND (A.RowOrder = @RowOrder)" & vbCrLf
            Sql &= vbCrLf

            cn_.Open()
            cmd.Connection = cn_
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql

            With cmd.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@SK_CertificateTablesColumns_ID", SK_CertificateTablesColumns_ID_)
                .AddWithValue("@RowOrder", RowOrder_)
            End With

            ' ExecuteScalar gives Nothing when no row matches; the -1 passed to GetNumericValue
            ' equals the value set on entry, which an error also leaves in place, so callers check
            ' Err_ to tell the cases apart.
            Get_RowID = GetNumericValue(cmd.ExecuteScalar(), -1)
            Return Get_RowID
        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            cmd = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts value records, not table rows: each cell is its own record, so a table with 3 columns
    ''' filled on RowOrder 0 to 3 gives 12. An error leaves -1.
    ''' </summary>
    Public Function Get_Count(ByVal SK_CertificateTables_ID_ As Long) As Integer
        Get_Count = -1

        Dim cn_ As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand()

        Try
            Dim Sql As String = ""

            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT COUNT(*)" & vbCrLf
            Sql &= "FROM SK_CertificateTablesValues A" & vbCrLf
            Sql &= "LEFT JOIN SK_CertificateTablesColumns CTC ON A.SK_CertificateTablesColumns_ID = CTC.RowID" & vbCrLf
            Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' As in Select_All, this condition excludes values whose column row is missing, so
            ' they are not counted.
            Sql &= "AND (CTC.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & vbCrLf
            Sql &= vbCrLf

            cn_.Open()
            cmd.Connection = cn_
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql

            With cmd.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
            End With


            Get_Count = GetNumericValue(cmd.ExecuteScalar(), -1)
            Return Get_Count
        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Count"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Count"
        Finally
            cmd = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the highest RowOrder used in a certificate table; ISNULL turns the NULL that MAX
    ''' gives over no rows into -1, so adding 1 yields 0 for an empty table and 5 when orders 0 to 4
    ''' exist. An error also yields -1, which only Err_ distinguishes from an empty table.
    ''' </summary>
    Public Function Get_MAX_RowOrder(ByVal SK_CertificateTables_ID_ As Long) As Integer
        Get_MAX_RowOrder = -1

        Dim cn_ As New SqlClient.SqlConnection(CnString)
        Dim cmd As New SqlClient.SqlCommand()

        Try
            Dim Sql As String = ""

            Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql &= "SELECT ISNULL(MAX(A.RowOrder),-1)" & vbCrLf
            Sql &= "FROM SK_CertificateTablesValues A" & vbCrLf
            Sql &= "LEFT JOIN SK_CertificateTablesColumns CTC ON A.SK_CertificateTablesColumns_ID = CTC.RowID" & vbCrLf
            Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Sql &= "AND (CTC.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & vbCrLf
            Sql &= vbCrLf

            cn_.Open()
            cmd.Connection = cn_
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql

            With cmd.Parameters
                .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
            End With


            Get_MAX_RowOrder = GetNumericValue(cmd.ExecuteScalar(), -1)
            Return Get_MAX_RowOrder
        Catch objErrException As SqlException
            Err_.ErrDesc = objErrException.Message
            Err_.ErrNumber = Err.Number & "/" & objErrException.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowOrder"
        Catch objException As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_MAX_RowOrder"
        Finally
            cmd = Nothing
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try
    End Function


    ''' <summary>
    ''' Reports whether the record still exists, returning True at once when a row is found. Nothing
    ''' from Select_By_RowID means its error is already in Err_, and an empty table sets a not-found
    ''' message; in both cases IsShowErrMsg_ decides whether Err_.MsgErr is called.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False

        Err_.ClearErr()

        Dim dt_ As DataTable = Select_By_RowID(RowID_)
        If dt_ Is Nothing Then
            ' Err_ already holds the error raised by Select_By_RowID
        ElseIf dt_.Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Return True
        End If


        ' Only a failed check reaches this line, so CanEdit is still False and the call depends on
        ' IsShowErrMsg_ alone.
        If IsShowErrMsg_ And CanEdit = False Then
            Err_.MsgErr()
        End If

        Return CanEdit
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific not-found message; it makes no other
    ''' test before returning True.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False

        Err_.ClearErr()

        Dim dt_ As DataTable = Select_By_RowID(RowID_)
        If dt_ Is Nothing Then
            ' Err_ already holds the error raised by Select_By_RowID
        ElseIf dt_.Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Return True
        End If

        ' As in CanEdit, only failed checks reach this point, with CanDelete still False.
        If IsShowErrMsg_ And CanDelete = False Then
            Err_.MsgErr()
        End If

        Return CanDelete
    End Function

#End Region

End Class
End Namespace
