Option Strict On
Option Explicit On
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Data.SqlClient
Namespace Security
    ''' <summary>
    ''' Keeps the link rows that pair an SC_UserInfo row with a GN_Company row. Insert_ and Delete_
    ''' run on the connection and transaction the caller supplies, while the select and check
    ''' methods each open and close their own connection from PublicVariables.CnString. No method
    ''' rethrows: a failure writes its message, number and routine name to PublicVariables.Err_, and
    ''' the method returns its starting value (False, an empty table or -1). Err_ is never cleared
    ''' here, so it can still hold an earlier error after a call that succeeds.
    ''' </summary>
    Public Class SC_UserInfoGN_Company
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company."
        ''' <summary>
        ''' Only the SQL_Builder calls in Insert_, Delete_ and Select_By_RowID use this constant.
        ''' The hand-written SQL in Select_All, IsUnique_UserInfo_ID and Get_RowID spells the table
        ''' name out, so renaming the table means editing those strings as well.
        ''' </summary>
        Public Const TableName_ As String = "SC_UserInfoGN_Company"
        ''' <summary>
        ''' These column-name constants are passed to SQL_Builder as column lists. Each constant's
        ''' text must match the database column exactly.
        ''' </summary>
        Public Const [RowID] As String = "RowID"
        Public Const [SC_UserInfo_ID] As String = "SC_UserInfo_ID"
        Public Const [GN_Company_ID] As String = "GN_Company_ID"
        Public Const [RowDesc] As String = "RowDesc"
        Public Const [InsertedBy] As String = "InsertedBy"
        Public Const [UpdatedBy] As String = "UpdatedBy"
        Public Const [FDateInsert] As String = "FDateInsert"
        Public Const [FDateUpdate] As String = "FDateUpdate"
        Public Const [FTimeInsert] As String = "FTimeInsert"
        Public Const [FTimeUpdate] As String = "FTimeUpdate"
        Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
        Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
        Public Const [RowUpdateVersion] As String = "RowUpdateVersion"
        Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"
        ''' <summary>
        ''' Only Insert_ and Delete_ read these two fields. The caller owns both objects and must
        ''' open the connection, and start any transaction, before calling either method.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection
        Public Property Transaction As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property
        Public Property Connection As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property
        Sub New(_Transaction As SqlTransaction, _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' With this constructor both fields stay Nothing, so Connection, and Transaction if one is
        ''' used, must be set before calling Insert_ or Delete_.
        ''' </summary>
        Sub New()

        End Sub
        ''' <summary>
        ''' The parameters come company first, then user, but the column list below puts the user
        ''' first. The arrays are matched by position, so a change to either array must keep the two
        ''' in step.
        ''' </summary>
        Public Function Insert_(ByVal GN_Company_ID_ As Int64, _
                                      ByVal SC_UserInfo_ID_ As Int64) As Boolean
            ' The result starts as False, so every exception path returns False. True is set only
            ' after ExecuteNonQuery finishes.
            Insert_ = False
            Dim Cmd As SqlCommand = Nothing
            Try
                ' CInt narrows the current user's RowID to Int32. A RowID above Int32.MaxValue
                ' (2147483647) throws OverflowException, which the general Catch records, and the
                ' method then returns False without running the insert.
                Dim InsertedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' The insert date and time are computed in this process, not by the database, so
                ' they follow the clock of the machine running this code.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Only these five columns get values. RowDesc, UpdatedBy and the other audit
                ' columns are left to whatever the table itself supplies.
                Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_,
                         New Object() {[SC_UserInfo_ID], [GN_Company_ID], [InsertedBy], [FDateInsert], [FTimeInsert]},
                         New Object() {SC_UserInfo_ID_, GN_Company_ID_, InsertedBy_, FDateInsert_, FTimeInsert_})

                ' The command joins the caller's connection and transaction. SqlClient throws if
                ' the connection is not open, or if the transaction belongs to a different
                ' connection.
                Cmd.Connection = Me.Connection
                Cmd.Transaction = Me.Transaction
                Cmd.ExecuteNonQuery()
                Insert_ = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                ' This number uses " / " with spaces, while the other methods use "/" with no
                ' spaces.
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & " / " & CStr(ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Insert_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Insert_"
            Finally
                ' Cmd starts as Nothing, and the builder may throw before assigning it, so it is
                ' checked before Dispose.
                If Cmd IsNot Nothing Then Cmd.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Deletes by primary key through the caller's connection and transaction. It returns True
        ''' only when at least one row was removed. An unknown RowID affects 0 rows and returns
        ''' False without writing to Err_.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Delete_ = False
            Dim Cmd As New SqlCommand
            Try
                Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_,
                         New Object() {[RowID]},
                         New Object() {RowID_})

                Cmd.Connection = Me.Connection
                Cmd.Transaction = Me.Transaction

                ' For example, deleting an existing RowID returns 1 and gives True, while an
                ' already-deleted RowID returns 0 and gives False.
                Dim Deleted_Rows As Int32 = Cmd.ExecuteNonQuery()
                If Deleted_Rows > 0 Then Delete_ = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Delete_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Delete_"
            Finally
                Cmd.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Runs on its own connection, outside any transaction set on this object, and sets no
        ''' isolation level. It returns an empty DataTable both when no row matches and when the
        ''' query fails.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Select_By_RowID = New DataTable
            Dim Sqa As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand

            Try
                Cn.Open()
                ' The builder gets the filter text that contains @RowID, and the parameter is
                ' added to the returned command afterwards. The two names must therefore match.
                Cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cn
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Sqa.SelectCommand = Cmd
                Sqa.Fill(Select_By_RowID)
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Select_By_RowID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Select_By_RowID"
            Finally
                Cmd.Dispose()
                Sqa.Dispose()
                ' If Open failed, the connection is still closed, so it is closed only when it is
                ' open.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function
        ''' <summary>
        ''' Lists one user's company links with display names for the user, the company and both
        ''' audit users. Where_ is appended as plain text after "WHERE (1=1)", so it must be empty
        ''' or begin with AND or OR, for example "AND GN_Company_ID_N LIKE N'A%'". It may use any
        ''' column of the derived table Q.
        ''' </summary>
        Public Function Select_All(ByVal SC_UserInfo_ID_ As Int64, ByVal [Where_] As String) As DataTable
            Select_All = New DataTable
            Dim Sqa As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim Sql_Text As String = ""
                Sql_Text &= "SELECT A.*" & vbCrLf
                Sql_Text &= ",UI.RowName AS SC_UserInfo_ID_N" & vbCrLf
                Sql_Text &= ",UI.UserLoginName" & vbCrLf
                Sql_Text &= ",C.RowName AS GN_Company_ID_N" & vbCrLf
                Sql_Text &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql_Text &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql_Text &= "FROM SC_UserInfoGN_Company A " & vbCrLf
                ' LEFT JOINs keep link rows whose user, company or audit user is missing, with the
                ' matching _N columns returned as NULL.
                Sql_Text &= "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
                Sql_Text &= "LEFT JOIN GN_Company C ON A.GN_Company_ID = C.RowID" & vbCrLf
                Sql_Text &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql_Text &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Sql_Text &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf

                Dim Cmd_Text As String = ""
                ' READ UNCOMMITTED lets this query read rows that are not yet committed, including
                ' rows Insert_ wrote inside a transaction that is still open.
                Cmd_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Cmd_Text &= "SELECT * FROM " & vbCrLf
                ' The inner query is wrapped as the derived table Q so that Where_ can filter on
                ' aliases such as SC_UserInfo_ID_N or UserLoginName. A plain WHERE clause could
                ' not refer to those aliases.
                Cmd_Text &= "(" & Sql_Text & ")Q" & vbCrLf
                Cmd_Text &= "WHERE (1=1) " & vbCrLf
                Cmd_Text &= [Where_] & vbCrLf
                Cmd_Text &= "" & vbCrLf
                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Cmd_Text
                ' Only the user id is a parameter. Whatever Where_ contains is part of the command
                ' text itself.
                Cmd.Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                Sqa.SelectCommand = Cmd
                Sqa.Fill(Select_All)
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Select_All"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Select_All"
            Finally
                Cmd.Dispose()
                Sqa.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function
        ''' <summary>
        ''' Counts the rows that hold the same user and company pair while leaving out the row whose
        ''' RowID equals RowID_. When editing a row, pass its own RowID, and when adding a new pair,
        ''' pass an id no row has. For example, if row 7 holds (user 3, company 5), checking RowID 7
        ''' with (3, 5) counts 0 and gives True, while checking RowID 0 counts 1 and gives False.
        ''' False is also returned on error.
        ''' </summary>
        Public Function IsUnique_UserInfo_ID(ByVal RowID_ As Int64, _
            ByVal GN_Company_ID_ As Int64, _
            ByVal SC_UserInfo_ID_ As Int64) As Boolean
            IsUnique_UserInfo_ID = False
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql_txt As String = ""
                Sql_txt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_txt &= "SELECT COUNT(*) " & vbCrLf
                Sql_txt &= "FROM SC_UserInfoGN_Company A" & vbCrLf
                Sql_txt &= "WHERE (A.RowID <> @RowID)" & vbCrLf
                Sql_txt &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                Sql_txt &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_txt &= "" & vbCrLf
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                ' CommandTimeout is measured in seconds.
                Cmd.CommandTimeout = 2000


                Cmd.CommandText = Sql_txt

                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Dim Tedad As Int64 = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar(), 0))

                ' Any count other than 0, including several duplicates, gives False.
                If Tedad = 0 Then
                    IsUnique_UserInfo_ID = True
                Else
                    IsUnique_UserInfo_ID = False
                End If
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.IsUnique_UserInfo_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.IsUnique_UserInfo_ID"
            Finally
                Cmd.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function
        ''' <summary>
        ''' Returns the RowID of a link row for the given pair, or -1 when none exists or the query
        ''' fails. TOP 1 has no ORDER BY, so if the pair occurs more than once, SQL Server does not
        ''' define which RowID comes back.
        ''' </summary>
        Public Function Get_RowID(ByVal GN_Company_ID_ As Int64, ByVal SC_UserInfo_ID_ As Int64) As Int64
            Get_RowID = -1
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim Sql_txt As String = ""
                Sql_txt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_txt &= "SELECT TOP 1 A.RowID " & vbCrLf
                Sql_txt &= "FROM SC_UserInfoGN_Company A" & vbCrLf
                Sql_txt &= "WHERE (1 = 1)" & vbCrLf
                Sql_txt &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
                Sql_txt &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_txt &= "" & vbCrLf
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = 2000


                Cmd.CommandText = Sql_txt

                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                End With

                ' ExecuteScalar returns Nothing when no row matches. -1 is passed as the fallback,
                ' which matches the starting value of the result.
                Dim RowID_ As Int64 = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))

                Get_RowID = RowID_
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Get_RowID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Taxi.SC_UserInfoGN_Company.Get_RowID"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function
    End Class
End Namespace
