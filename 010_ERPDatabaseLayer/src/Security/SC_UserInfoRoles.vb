Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.General
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Security


    ''' <summary>
    ''' Reads and writes the SC_UserInfoRoles table, where each row links one SC_UserInfo row to one
    ''' SC_Roles row. Insert_ and Delete_ run on the Connection_ and Transaction_ that the caller
    ''' supplies, so they join the caller's work; they return False and fill Err_ instead of
    ''' throwing. The select and check methods open their own connection from CnString and read
    ''' under READ UNCOMMITTED, so they can see rows that an open transaction has written but not
    ''' yet committed. Get_RowID gives the key that Delete_ needs, and IsUnique_UserInfo_ID tests a
    ''' user and role pair before it is written.
    ''' </summary>
    Public Class SC_UserInfoRoles

#Region " Constants "
        ''' <summary>
        ''' Each method adds its own name to this prefix and stores the result in Err_.ErrRutine, so
        ''' a logged error names both the class and the method.
        ''' </summary>
        Const ClassFullName_ = "SR_DatabaseLayer\Namespace Security\Public Class SC_UserInfoRoles\"
        ''' <summary>
        ''' SQL_Builder and the two list queries use this name. IsUnique_UserInfo_ID and Get_RowID
        ''' write the table name out in full, so a rename has to change those queries as well.
        ''' </summary>
        Public Const TableName_ = "SC_UserInfoRoles"

        ''' <summary>
        ''' Column-name constants that are handed to SQL_Builder. Their text must match the database
        ''' columns exactly.
        ''' </summary>
        Public Const RowID = "RowID"
        Public Const SC_UserInfo_ID = "SC_UserInfo_ID"
        Public Const SC_Roles_ID = "SC_Roles_ID"
        Public Const RowDesc = "RowDesc"
        Public Const UniqueIdentifierValue = "UniqueIdentifierValue"
#End Region

        ''' <summary>
        ''' Used only by Insert_ and Delete_. When it is not Nothing, it must belong to Connection_,
        ''' because ADO.NET rejects a command whose transaction is on another connection.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        ''' <summary>
        ''' Insert_ and Delete_ never open this connection. The caller must open it before either
        ''' call, or ExecuteNonQuery fails and the method returns False.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection

#Region " Properties "
        Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Use this constructor for writes. It stores the caller's open connection and its
        ''' transaction, and the caller keeps ownership of both.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' With this constructor, Connection_ stays Nothing until the property is set. Until then
        ''' only the select and check methods work; Insert_ and Delete_ fail into Err_.
        ''' </summary>
        Sub New()
        End Sub
#End Region

#Region " PublicMethods "

        ''' <summary>
        ''' Adds one link row. The method returns True only if ExecuteNonQuery completes, and it
        ''' does not check for duplicates, so call IsUnique_UserInfo_ID first where a pair must not
        ''' repeat.
        ''' </summary>
        Public Function Insert_(ByVal SC_Roles_ID_ As Int64, _
                                ByVal SC_UserInfo_ID_ As Int64 _
                                ) As Boolean
            Dim DB_OK As Boolean = False
            Dim SQL_Command As New SqlClient.SqlCommand
            ' Two-element arrays, since VB bounds are inclusive. ColumnsName(i) must pair with
            ' Values(i), so the role ID goes first in both arrays.
            Dim ColumnsName(1) As Object
            Dim Values(1) As Object
            Try
                ColumnsName(0) = SC_Roles_ID
                ColumnsName(1) = SC_UserInfo_ID

                Values(0) = SC_Roles_ID_
                Values(1) = SC_UserInfo_ID_

                ' This replaces the command created at the declaration. The Finally block disposes
                ' whichever command the variable holds at that point.
                SQL_Command = SQL_Builder.Build_Insert_Command(TableName_, ColumnsName, Values)
                SQL_Command.CommandTimeout = 300
                SQL_Command.Connection = Me.Connection_
                SQL_Command.Transaction = Me.Transaction_
                SQL_Command.ExecuteNonQuery()
                DB_OK = True
            Catch sqlExp As SqlException
                Err_.ErrDesc = sqlExp.Message
                ' The stored number has the form "VB error number/SqlException.ErrorCode", so both
                ' codes are kept in one string.
                Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch expt As Exception
                ' The error is recorded and swallowed. DB_OK stays False, so a failed write shows
                ' up only in the return value and in Err_.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                SQL_Command.Dispose()
            End Try
            Return DB_OK
        End Function
        ''' <summary>
        ''' Deletes by primary key. The affected row count is not checked, so a RowID_ that matches
        ''' no row still returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim DB_OK As Boolean = False
            Dim SQL_Command As New SqlClient.SqlCommand
            Dim WhereColumnsName(0) As Object
            Dim WhereValues(0) As Object
            Try
                WhereColumnsName(0) = RowID
                WhereValues(0) = RowID_

                SQL_Command = SQL_Builder.Build_Delete_Command(TableName_, WhereColumnsName, WhereValues)
                SQL_Command.CommandTimeout = 300
                SQL_Command.Connection = Me.Connection_
                SQL_Command.Transaction = Me.Transaction_
                SQL_Command.ExecuteNonQuery()
                DB_OK = True
            Catch sqlExp As SqlException
                Err_.ErrDesc = sqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch expt As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                SQL_Command.Dispose()
            End Try
            Return DB_OK
        End Function

        ''' <summary>
        ''' Returns the matching row, or an empty DataTable when there is none. It also returns an
        ''' empty table after a SqlException, which Msg.ErrSql reports. Any other exception is
        ''' rethrown once the Finally cleanup has run.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim DT As New DataSet
            Dim Table As New DataTable
            Dim SQL_Adapter As New SqlClient.SqlDataAdapter
            Dim SQL_Connection As New SqlClient.SqlConnection(CnString)
            Dim SQL_Command As New SqlClient.SqlCommand

            Try
                SQL_Connection.Open()

                ' The filter string refers to @RowID. The parameter is added afterwards, and it
                ' must be added before Fill runs.
                SQL_Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                SQL_Command.CommandTimeout = 2000
                SQL_Command.Connection = SQL_Connection
                SQL_Command.Parameters.AddWithValue("@RowID", RowID_)
                SQL_Adapter.SelectCommand = SQL_Command
                SQL_Adapter.Fill(DT)

                Table = DT.Tables(0)

            Catch sqlExp As SqlException
                Msg.ErrSql(Msg.GetFarsiException(sqlExp))
            Catch expt As Exception
                Throw
            Finally
                SQL_Command.Dispose()
                DT.Dispose()
                SQL_Adapter.Dispose()
                ' If Open threw, the connection is still closed here, so the state check skips
                ' Close.
                If SQL_Connection.State = ConnectionState.Open Then SQL_Connection.Close()
            End Try

            Return Table

        End Function


        ''' <summary>
        ''' Returns the roles of one user, not the whole table. Where_ is raw SQL appended after
        ''' WHERE (1=1), so it must be empty or begin with AND, for example "AND SC_Roles_ID_N LIKE
        ''' '%x%'". It can filter on any column the inner query outputs.
        ''' </summary>
        Public Function Select_All(ByVal SC_UserInfo_ID_ As Int64, _
                                   ByVal Where_ As String) As DataTable

            Dim DT As New DataSet
            Dim Table As New DataTable
            Dim SQL_Adapter As New SqlClient.SqlDataAdapter
            Dim SQL_Connection As New SqlClient.SqlConnection(CnString)
            Dim SQL_Command As New SqlClient.SqlCommand

            Try
                Dim SelectPart As String = ""
                ' Only RowID and the joined name columns are output. The outer Where_ cannot
                ' filter on the SC_Roles_ID or SC_UserInfo_ID columns here, unlike in
                ' Select_By_SC_Roles_ID.
                SelectPart &= "SELECT A.RowID" & vbCrLf
                SelectPart &= ",UI.RowName AS SC_UserInfo_ID_N" & vbCrLf
                SelectPart &= ",UI.UserLoginName" & vbCrLf
                SelectPart &= ",R.RowName AS SC_Roles_ID_N" & vbCrLf
                SelectPart &= "FROM " & TableName_ & " A" & vbCrLf
                ' Both joins are INNER, so a link row whose user or role row is missing does not
                ' appear.
                SelectPart &= "INNER JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
                SelectPart &= "INNER JOIN SC_Roles R ON A.SC_Roles_ID = R.RowID" & vbCrLf
                SelectPart &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                SelectPart &= "" & vbCrLf

                Dim FullQuery As String = ""
                ' The SET statement runs in the same batch on this new connection, so the
                ' isolation level applies only to this query's session.
                FullQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                FullQuery &= "SELECT * FROM " & vbCrLf
                ' The inner query is wrapped as derived table Q. This lets Where_ use the column
                ' aliases such as SC_UserInfo_ID_N, which a WHERE clause on the inner SELECT could
                ' not reference.
                FullQuery &= "(" & SelectPart & ")Q" & vbCrLf
                FullQuery &= "WHERE (1=1) " & vbCrLf
                FullQuery &= Where_ & vbCrLf
                FullQuery &= "" & vbCrLf
                SQL_Connection.Open()

                SQL_Command.Connection = SQL_Connection
                SQL_Command.CommandType = CommandType.Text
                SQL_Command.CommandTimeout = 2000
                SQL_Command.CommandText = FullQuery
                SQL_Command.Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                SQL_Adapter.SelectCommand = SQL_Command
                SQL_Adapter.Fill(DT)

                Table = DT.Tables(0)

            Catch sqlExp As SqlException
                Msg.ErrSql(Msg.GetFarsiException(sqlExp))
            Catch expt As Exception
                Throw
            Finally
                SQL_Command.Dispose()
                SQL_Adapter.Dispose()
                DT.Dispose()
                If SQL_Connection.State = ConnectionState.Open Then SQL_Connection.Close()
            End Try

            Return Table

        End Function


        ''' <summary>
        ''' Returns the users linked to one role. Where_ follows the same rules as in Select_All,
        ''' but A.* is selected here, so every column of the link table can be filtered as well.
        ''' </summary>
        Public Function Select_By_SC_Roles_ID(ByVal SC_Roles_ID_ As Int64, _
                                             ByVal Where_ As String) As DataTable

            Dim DT As New DataSet
            Dim Table As New DataTable
            Dim SQL_Adapter As New SqlClient.SqlDataAdapter
            Dim SQL_Connection As New SqlClient.SqlConnection(CnString)
            Dim SQL_Command As New SqlClient.SqlCommand

            Try
                Dim SelectPart As String = ""
                SelectPart &= "SELECT A.*" & vbCrLf
                SelectPart &= ",UI.RowName AS SC_UserInfo_ID_N" & vbCrLf
                SelectPart &= ",UI.UserLoginName" & vbCrLf
                SelectPart &= ",R.RowName AS SC_Roles_ID_N" & vbCrLf
                SelectPart &= "FROM " & TableName_ & " A" & vbCrLf
                SelectPart &= "INNER JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
                SelectPart &= "INNER JOIN SC_Roles R ON A.SC_Roles_ID = R.RowID" & vbCrLf
                SelectPart &= "WHERE (A.SC_Roles_ID = @SC_Roles_ID)" & vbCrLf
                SelectPart &= "" & vbCrLf

                Dim FullQuery As String = ""
                FullQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                FullQuery &= "SELECT * FROM " & vbCrLf
                FullQuery &= "(" & SelectPart & ")Q" & vbCrLf
                FullQuery &= "WHERE (1=1) " & vbCrLf
                FullQuery &= Where_ & vbCrLf
                FullQuery &= "" & vbCrLf


                SQL_Connection.Open()

                SQL_Command.Connection = SQL_Connection
                SQL_Command.CommandType = CommandType.Text
                SQL_Command.CommandTimeout = 2000
                SQL_Command.CommandText = FullQuery
                SQL_Command.Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                SQL_Adapter.SelectCommand = SQL_Command
                SQL_Adapter.Fill(DT)

                Table = DT.Tables(0)

            Catch sqlExp As SqlException
                Msg.ErrSql(Msg.GetFarsiException(sqlExp))
            Catch expt As Exception
                Throw
            Finally
                SQL_Command.Dispose()
                SQL_Adapter.Dispose()
                DT.Dispose()
                If SQL_Connection.State = ConnectionState.Open Then SQL_Connection.Close()
            End Try

            Return Table

        End Function

        ''' <summary>
        ''' Counts other rows with the same user and role, leaving out RowID_, and returns True when
        ''' the count is 0. For example, if row 7 links user 3 to role 5, then (7, 5, 3) gives True
        ''' and (0, 5, 3) gives False. The argument order is row, role, user.
        ''' </summary>
        Public Function IsUnique_UserInfo_ID(ByVal RowID_ As Int64, ByVal SC_Roles_ID_ As Int64, ByVal SC_UserInfo_ID_ As Int64) As Boolean
            Dim OK_ As Boolean = False
            Dim SQL_Connection As New SqlClient.SqlConnection(CnString)
            Dim SQL_Command As New SqlClient.SqlCommand
            Try
                Dim Qs As String = ""
                Qs &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qs &= "SELECT COUNT(*) " & vbCrLf
                Qs &= "FROM SC_UserInfoRoles A" & vbCrLf
                Qs &= "WHERE (A.RowID <> @RowID)" & vbCrLf
                Qs &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                Qs &= "AND (A.SC_Roles_ID = @SC_Roles_ID)" & vbCrLf
                Qs &= "" & vbCrLf

                SQL_Connection.Open()

                SQL_Command.Connection = SQL_Connection
                SQL_Command.CommandType = CommandType.Text
                SQL_Command.CommandTimeout = 2000
                SQL_Command.CommandText = Qs
                With SQL_Command
                    .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' Any exception leaves OK_ at False, so a failed check reads as "not unique".
                If CLng(Validating.GetNumericValue(SQL_Command.ExecuteScalar, 0)) = 0 Then
                    OK_ = True
                Else
                    OK_ = False
                End If
            Catch sqlExp As SqlException
                Msg.ErrSql(Msg.GetFarsiException(sqlExp))
            Catch expt As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
            Finally
                SQL_Command.Dispose()
                If SQL_Connection.State = ConnectionState.Open Then SQL_Connection.Close()
            End Try
            Return OK_
        End Function


        ''' <summary>
        ''' Returns the RowID of a row linking the given role and user. The result is -1 when
        ''' nothing matches or when an exception is caught, because RowID_ starts at -1 and that
        ''' value is also the fallback passed to GetNumericValue.
        ''' </summary>
        Public Function Get_RowID(ByVal SC_Roles_ID_ As Int64, ByVal SC_UserInfo_ID_ As Int64) As Int64
            Dim RowID_ As Int64 = -1
            Dim SQL_Connection As New SqlClient.SqlConnection(CnString)
            Dim SQL_Command As New SqlClient.SqlCommand
            Try
                Dim Qs As String = ""
                Qs &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' TOP 1 has no ORDER BY, so if duplicate pairs exist, which of their RowIDs comes
                ' back is not fixed.
                Qs &= "SELECT TOP 1 A.RowID " & vbCrLf
                Qs &= "FROM SC_UserInfoRoles A" & vbCrLf
                Qs &= "WHERE (1 = 1)" & vbCrLf
                Qs &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                Qs &= "AND (A.SC_Roles_ID = @SC_Roles_ID)" & vbCrLf
                Qs &= "" & vbCrLf

                SQL_Connection.Open()

                SQL_Command.Connection = SQL_Connection
                SQL_Command.CommandType = CommandType.Text
                SQL_Command.CommandTimeout = 2000
                SQL_Command.CommandText = Qs
                With SQL_Command
                    .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                End With
                RowID_ = CLng(Validating.GetNumericValue(SQL_Command.ExecuteScalar, -1))

            Catch sqlExp As SqlException
                Msg.ErrSql(Msg.GetFarsiException(sqlExp))
            Catch expt As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowID"
            Finally
                SQL_Command = Nothing
                ' The connection was opened here, so it is closed here. It stays closed if Open
                ' failed.
                If SQL_Connection.State = ConnectionState.Open Then SQL_Connection.Close()
            End Try
            Return RowID_
        End Function

#End Region

    End Class

End Namespace
