Imports WelmeviaLibrary
Imports ERP_Common
Imports System.Data.SqlClient

Namespace Workflow
''' <summary>
''' Reads and writes rows of the WF_WorkflowFix_Function table, where each row links a workflow to a
''' fixed function under a name and description. Insert_, Update_ and Delete_ run on the Connection
''' and Transaction the caller supplied, usually through the two-argument constructor, so their
''' changes commit or roll back with the caller's other work. Those three store failures in
''' PublicVariables.Err_ and return False instead of throwing. The select methods and
''' IsUnique_RowName each open and close their own connection from PublicVariables.CnString, outside
''' the caller's transaction. Company and user IDs come from the PublicVariables current company and
''' user, not from parameters.
''' </summary>
Public Class WF_WorkflowFix_Function

    'use this class In transaction mode
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function."
    ''' <summary>
    ''' Table and column names used to build the column arrays that go to the SQL builder. Each
    ''' string must match the database column name exactly, because the builder receives it as the
    ''' column name.
    ''' </summary>
    Public Const TableName_ As String = "WF_WorkflowFix_Function"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const WF_Workflow_ID As String = "WF_Workflow_ID"
    Public Const WF_Fix_Function_ID As String = "WF_Fix_Function_ID"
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

    ''' <summary>
    ''' Transaction that the write commands enlist in. It must belong to Connection, or executing a
    ''' command with both set fails. When it is Nothing, the commands run without a transaction.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property


    'use this property for database CRUD operation
    Private Connection_ As SqlConnection
    ''' <summary>
    ''' Connection used only by Insert_, Update_ and Delete_. It must already be open, because those
    ''' methods execute without opening it. The select methods ignore it.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property


#Region "CRUD Function"

    'this constructot use for In transaction mode(InTrans)
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' Stores the caller's transaction and connection so Insert_, Update_ and Delete_ run
        ' inside that transaction. The parameterless constructor leaves both as Nothing, so the
        ' properties must be set before any write method is called.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    'this constructot use for In CRUD mode
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one link row and returns True when the insert affects at least one row. Any exception
    ''' is caught, its details go to PublicVariables.Err_, and False is returned. Callers must check
    ''' the result and roll back their own transaction.
    ''' </summary>
    Public Function Insert_(ByVal WF_Workflow_ID_ As Long, _
                   ByVal WF_Fix_Function_ID_ As Long, _
                  ByVal RowName_ As String, _
                   ByVal RowDesc_ As String, _
                   ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Rt As Boolean = False
        Dim Comm As New SqlClient.SqlCommand

        Try

            ' The company, the inserting user and the local date and time come from the current
            ' session here, not from the caller.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Columns_ and Values_ are matched by position, so the nine entries must stay in the
            ' same order in both arrays. For example, the fourth column, RowName, takes RowName_.
            Dim Columns_() As Object = {GN_Company_ID, WF_Workflow_ID, WF_Fix_Function_ID, RowName, UniqueIdentifierValue, RowDesc, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values_() As Object = {GN_Company_ID_, WF_Workflow_ID_, WF_Fix_Function_ID_, RowName_, UniqueIdentifierValue_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_}

            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            Comm.Connection = Connection_
            Comm.Transaction = Transaction_
            If Comm.ExecuteNonQuery > 0 Then Rt = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            ' Err.Number is the VB error number and ex.ErrorCode is the exception's HRESULT. They
            ' are stored together as "number/code" text.
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Insert_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Insert_"
        Finally
            ' Disposing the command leaves Connection_ open for the caller's next statement in the
            ' same transaction.
            Comm.Dispose()
        End Try

        Return Rt

    End Function

    ''' <summary>
    ''' Rewrites the name, description and active flag of the row with RowID_, and stamps the
    ''' updating user, the local date and time, the server time and a new RowUpdateVersion. It
    ''' returns True only when a row matched, so a RowID_ that no longer exists returns False with
    ''' nothing recorded in Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                           ByVal RowName_ As String, _
                           ByVal RowDesc_ As String, _
                           ByVal IsActive_ As Boolean) As Boolean

        Dim Rt As Boolean = False
        Dim Comm As New SqlClient.SqlCommand

        Try

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Unlike the other values, these two are SQL expression text with a keyword prefix
            ' rather than plain data. They give the server time from GETDATE() and the row's
            ' current RowUpdateVersion plus one, so version 3 becomes 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Columns_() As Object = {RowName, RowDesc, IsActive, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Values_() As Object = {RowName_, RowDesc_, IsActive_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text refers to @RowID, so the parameter added just below must be present
            ' before the command executes.
            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")
            Comm.Connection = Connection_
            Comm.Transaction = Transaction_
            Comm.Parameters.AddWithValue("@RowID", RowID_)
            If Comm.ExecuteNonQuery > 0 Then Rt = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Update_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Update_"
        Finally
            Comm.Dispose()
        End Try

        Return Rt

    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ by passing a single column/value pair to the
    ''' delete builder. It returns False when no row matched or when an error occurred, and records
    ''' errors in Err_ the same way Insert_ does.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Rt As Boolean = False
        Dim Comm As New SqlClient.SqlCommand

        Try
            Dim Columns_() As Object = {RowID}
            Dim Values_() As Object = {RowID_}

            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
            Comm.Connection = Connection_
            Comm.Transaction = Transaction_
            If Comm.ExecuteNonQuery > 0 Then Rt = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Delete_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Delete_"
        Finally
            Comm.Dispose()
        End Try


        Return Rt

    End Function

    ''' <summary>
    ''' Returns the full row for RowID_ as a table with zero or one rows, read on its own
    ''' connection. Unlike the write methods, it records the error and then rethrows it, so the
    ''' caller receives the exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DT As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ConnE As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try
            ConnE.Open()

            Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Comm.Connection = ConnE
            Comm.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = Comm
            DA.Fill(DT)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw

        Finally
            Comm.Dispose()
            DA.Dispose()
            If ConnE.State = ConnectionState.Open Then ConnE.Close()
        End Try

        ' For a SELECT, Fill creates the result table even when no rows come back, so Tables(0) is
        ' an empty table rather than missing when no row matches.
        Return DT.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the links of one workflow together with display names (the _N columns) for the
    ''' workflow, function, function type, system and the inserting and updating users. The LEFT
    ''' JOINs keep a link even when a referenced row is missing, in which case its name is NULL.
    ''' </summary>
    Public Function Select_All(ByVal WF_Workflow_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim DT As New DataSet
        Dim DA As New SqlDataAdapter
        Dim ConnE As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try
            Dim Qry As String = ""
            Qry &= "SELECT A.*" & vbCrLf
            Qry &= ",WF.RowName AS WF_Workflow_ID_N" & vbCrLf
            Qry &= ",F.RowName AS WF_Fix_Function_ID_N" & vbCrLf
            Qry &= ",FT.RowName AS WF_Fix_FunctionType_ID_N" & vbCrLf
            Qry &= ",S.RowName AS GN_Fix_Systems_ID_N" & vbCrLf
            Qry &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Qry &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Qry &= "FROM WF_WorkflowFix_Function A " & vbCrLf
            Qry &= "LEFT JOIN WF_Workflow WF ON A.WF_Workflow_ID = WF.RowID" & vbCrLf
            Qry &= "LEFT JOIN WF_Fix_Function F ON A.WF_Fix_Function_ID = F.RowID" & vbCrLf
            Qry &= "LEFT JOIN WF_Fix_FunctionType FT ON F.WF_Fix_FunctionType_ID = FT.RowID" & vbCrLf
            Qry &= "LEFT JOIN GN_Fix_Systems S ON F.GN_Fix_Systems_ID = S.RowID" & vbCrLf
            Qry &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Qry &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Qry &= "WHERE (A.WF_Workflow_ID = @WF_Workflow_ID)" & vbCrLf
            Qry &= vbCrLf

            ' The inner query is wrapped as Q so that Where_ can filter on its aliased columns.
            ' Where_ is added as raw SQL after WHERE (1=1), so it must be empty or begin with
            ' AND/OR, for example "AND IsActive = 1" or "AND WF_Fix_Function_ID_N LIKE N'A%'".
            Dim FinalQry_ As String = ""
            ' Sets the isolation level for this connection's session. The read then does not wait
            ' for locks held by open transactions and can return rows that are not yet committed.
            FinalQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            FinalQry_ &= "SELECT * FROM " & vbCrLf
            FinalQry_ &= "(" & Qry & ")Q" & vbCrLf
            FinalQry_ &= "WHERE (1=1) " & vbCrLf
            FinalQry_ &= Where_ & vbCrLf
            FinalQry_ &= vbCrLf

            ConnE.Open()

            Comm.Connection = ConnE
            Comm.CommandType = CommandType.Text
            Comm.CommandText = FinalQry_
            Comm.Parameters.AddWithValue("@WF_Workflow_ID", WF_Workflow_ID_)

            DA.SelectCommand = Comm
            DA.Fill(DT)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Select_All"
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.Select_All"
            Throw

        Finally
            Comm.Dispose()
            DA.Dispose()
            If ConnE.State = ConnectionState.Open Then ConnE.Close()
        End Try

        Return DT.Tables(0)

    End Function

    Public Function Select_All_2(ByVal WF_Workflow_ID_ As Integer, ByVal Where_ As String) As DataTable

        Dim DT As New DataSet
        Dim Res_DT As New DataTable
        Dim DA As New SqlDataAdapter
        Dim ConnE As New SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try
            Dim Qry As String = ""
            Qry &= "SELECT A.*" & vbCrLf
            Qry &= ",WF.RowName AS WF_Workflow_ID_N" & vbCrLf
            Qry &= "FROM WF_WorkflowFix_Function A" & vbCrLf
            Qry &= "LEFT JOIN WF_Workflow WF ON A.WF_Workflow_ID = WF.RowID" & vbCrLf
            Qry &= "LEFT JOIN WF_Fix_Function F ON A.WF_Fix_Function_ID = F.RowID" & vbCrLf
            ' Both conditions test joined columns, so a link whose workflow or function row is
            ' missing is dropped despite the LEFT JOIN. A function whose type is NULL is dropped
            ' too, because NULL <> 2 is not true.
            Qry &= "WHERE (WF.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Qry &= "AND (F.WF_Fix_FunctionType_ID <> 2)" & vbCrLf
            If WF_Workflow_ID_ > 0 Then Qry &= "AND (A.WF_Workflow_ID = @WF_Workflow_ID)" & vbCrLf
            Qry &= vbCrLf

            Dim FinalQry_ As String = ""
            FinalQry_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            FinalQry_ &= "SELECT * FROM " & vbCrLf
            FinalQry_ &= "(" & Qry & ")Q" & vbCrLf
            FinalQry_ &= "WHERE (1=1) " & vbCrLf
            FinalQry_ &= Where_ & vbCrLf
            FinalQry_ &= vbCrLf

            ConnE.Open()

            Comm.Connection = ConnE
            Comm.CommandType = CommandType.Text
            ' CommandTimeout is in seconds, so 2000 allows about 33 minutes, far more than the
            ' 30-second default.
            Comm.CommandTimeout = 2000
            Comm.CommandText = FinalQry_
            With Comm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_Workflow_ID", WF_Workflow_ID_)
            End With

            DA.SelectCommand = Comm
            DA.Fill(DT)

            ' Res_DT keeps a reference to the filled table, so it can still be returned after DT
            ' is disposed in Finally.
            Res_DT = DT.Tables(0)

        Catch ex As SqlException
            ' A SqlException is only shown to the user as a message and is not rethrown, so the
            ' method then returns the empty Res_DT created at the start. Other exceptions are
            ' recorded and rethrown.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ex))

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_2"
            Throw

        Finally
            Comm.Dispose()
            DA.Dispose()
            DT.Dispose()
            If ConnE.State = ConnectionState.Open Then ConnE.Close()
        End Try

        Return Res_DT

    End Function

    ''' <summary>
    ''' Returns True when no other row in the current company and this workflow has RowName_ as its
    ''' name, either as given or in the forms returned by GetFarsi and GetArabic. RowID_ excludes
    ''' the row being edited; for a new row, pass an ID that no existing row has.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                     ByVal WF_Workflow_ID_ As Long, _
                                     ByVal RowID_ As Long) As Boolean

        Dim Rt As Boolean = False
        Dim ConnE As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Comm As New SqlClient.SqlCommand

        Try
            Dim Qry_ As String = ""
            Qry_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qry_ += "SELECT COUNT(*) " & vbCrLf
            Qry_ += "FROM WF_WorkflowFix_Function A" & vbCrLf
            Qry_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Qry_ += "AND (A.WF_Workflow_ID = @WF_Workflow_ID)" & vbCrLf
            Qry_ += "AND ((A.RowName = @RowName)" & vbCrLf
            Qry_ += "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Qry_ += "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Qry_ += "AND (A.RowID <> @RowID)" & vbCrLf
            Qry_ += vbCrLf

            ConnE.Open()

            Comm.Connection = ConnE
            Comm.CommandType = CommandType.Text
            Comm.CommandText = Qry_
            With Comm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WF_Workflow_ID", WF_Workflow_ID_)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' ExecuteScalar returns the count, and GetNumericValue turns it into a number with 0
            ' as its fallback. Only a count of 0 means unique, so a count of 1 returns False.
            If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar, 0D)) = 0 Then
                Rt = True
            Else
                Rt = False
            End If

        Catch ex As SqlException
            ' On any error Rt stays False, so a check that fails reads the same as "not unique".
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.IsUnique_RowName"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Workflow.WF_WorkflowFix_Function.IsUnique_RowName"

        Finally
            ' Comm is only released, not disposed. This method's own connection is closed here
            ' whatever the outcome.
            Comm = Nothing
            If ConnE.State = ConnectionState.Open Then ConnE.Close()
        End Try

        Return Rt

    End Function

#End Region

End Class
End Namespace
