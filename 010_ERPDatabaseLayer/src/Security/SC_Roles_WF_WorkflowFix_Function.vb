Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Msg
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common

Namespace Security
    ''' <summary>
    ''' Stores and reads rows that link a role to a workflow-fix function, each row stamped with the
    ''' current company, user and Persian date and time. Insert_ and Delete_ run on the Connection
    ''' and Transaction the caller supplies, through the constructor or the properties, and never
    ''' open, commit or close them; they report failure by returning False and filling Err_. The two
    ''' select methods and IsUnique_Roles_ID open their own connection from CnString, so they are
    ''' not part of that transaction. Insert_ does no duplicate check itself, so callers wanting one
    ''' pairs it with IsUnique_Roles_ID first.
    ''' </summary>
    Public Class SC_Roles_WF_WorkflowFix_Function

        ''' <summary>
        ''' Each method name is appended to this prefix to fill Err_.ErrRutine, which is why it ends
        ''' with a dot.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_Roles_WF_WorkflowFix_Function."

        Public Const TableName_ As String = "SC_Roles_WF_WorkflowFix_Function"

        ''' <summary>
        ''' These column-name constants fill the Cols_ arrays below and can be used by callers to
        ''' read columns from returned tables.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const SC_Roles_ID As String = "SC_Roles_ID"
        Public Const WF_WorkflowFix_Function_ID As String = "WF_WorkflowFix_Function_ID"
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
        ''' Use this form when Insert_ or Delete_ must join a caller's transaction; the class keeps
        ''' both objects as given.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            MyBase.New()
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' With this constructor Connection_ stays Nothing until the property is set, so Insert_
        ''' and Delete_ fail and return False, while the select methods still work.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub


        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property


        Public Function Insert_(ByVal SC_Roles_ID_ As Long, ByVal WF_WorkflowFix_Function_ID_ As Long) As Boolean
            Dim Res As Boolean = False
            Dim Cmd As New SqlCommand
            Try
                ' Company and user come from session globals, not parameters; CInt throws on a
                ' RowID beyond Integer range, and the general Catch below records that.
                Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim FDateInsert_ As String = strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                ' Cols_ and Vals_ are parallel arrays: the value at each index belongs to the
                ' column at the same index, so reorder both together.
                Dim Cols_() As Object = {SC_Roles_ID, WF_WorkflowFix_Function_ID,
                            GN_Company_ID, InsertedBy, FDateInsert, FTimeInsert}
                Dim Vals_() As Object = {SC_Roles_ID_, WF_WorkflowFix_Function_ID_,
                            GN_Company_ID_, InsertedBy_, FDateInsert_, FTimeInsert_}

                Cmd = Build_Insert_Command(TableName_, Cols_, Vals_)
                Cmd.CommandTimeout = 300
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' The affected-row count is not checked, so success only means no exception was
                ' raised.
                Cmd.ExecuteNonQuery()
                Res = True
            Catch SqlExc As SqlException
                Err_.ErrDesc = SqlExc.Message
                ' ErrNumber joins the VB error number and SqlException.ErrorCode with a slash,
                ' e.g. "5/-2146232060".
                Err_.ErrNumber = CStr(Information.Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Information.Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Cmd.Dispose()
            End Try
            Return Res
        End Function

        ''' <summary>
        ''' The row is chosen by RowID alone, with no company filter, and deleting a RowID that does
        ''' not exist still returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Res As Boolean = False
            Dim Cmd As New SqlCommand
            Try
                Dim Cols_() As Object = {RowID}
                Dim Vals_() As Object = {RowID_}

                Cmd = Build_Delete_Command(TableName_, Cols_, Vals_)
                Cmd.CommandTimeout = 300
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.ExecuteNonQuery()
                Res = True
            Catch SqlExc As SqlException
                Err_.ErrDesc = SqlExc.Message
                Err_.ErrNumber = CStr(Information.Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Information.Err.Number)
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Cmd.Dispose()
            End Try
            Return Res
        End Function

        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Dataset_temp As New DataSet
            Dim DataTable_Temp As New DataTable
            Dim Adapter As New SqlDataAdapter

            ' A fresh connection is used, so this read does not see Connection_ or Transaction_.
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlCommand
            Try

                Cn.Open()
                Cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.CommandTimeout = 2000
                Cmd.Connection = Cn

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Adapter.SelectCommand = Cmd
                Adapter.Fill(Dataset_temp)

                ' Only the first result set is kept.
                DataTable_Temp = Dataset_temp.Tables(0)

            Catch SqlExc As SqlException
                ' If ErrSql returns instead of throwing, the empty DataTable created at the top is
                ' returned.
                ErrSql(GetFarsiException(SqlExc))
            Catch ex As Exception
                ' Non-SQL exceptions go to the caller unchanged.
                Throw
            Finally
                Cmd.Dispose()
                Dataset_temp.Dispose()
                Adapter.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return DataTable_Temp
        End Function

        ''' <summary>
        ''' Where_ is appended as raw SQL after WHERE (1=1), so it should start with AND and may use
        ''' only Q's columns: RowID, WF_WorkflowFix_Function_ID_N and WF_Workflow_ID_N.
        ''' </summary>
        Public Function Select_All(ByVal SC_Roles_ID_ As Long, ByVal WF_Workflow_ID_ As Integer, ByVal Where_ As String) As DataTable
            Dim Dataset_temp As New DataSet
            Dim DataTable_Temp As New DataTable
            Dim Adapter As New SqlDataAdapter

            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlCommand
            Try

                Dim Sql_1 As String = ""
                Sql_1 &= "SELECT A.RowID" & vbNewLine
                Sql_1 &= ",WFF.RowName AS WF_WorkflowFix_Function_ID_N" & vbNewLine
                Sql_1 &= ",WF.RowName AS WF_Workflow_ID_N" & vbNewLine

                Sql_1 &= "FROM SC_Roles_WF_WorkflowFix_Function A" & vbNewLine
                ' The joins are LEFT, but the WF.GN_Company_ID test below drops any row whose
                ' function or workflow is missing, since a NULL company never equals the
                ' parameter.
                Sql_1 &= "LEFT JOIN WF_WorkflowFix_Function WFF ON A.WF_WorkflowFix_Function_ID = WFF.RowID" & vbNewLine
                Sql_1 &= "LEFT JOIN WF_Workflow WF ON WFF.WF_Workflow_ID = WF.RowID" & vbNewLine

                Sql_1 &= "WHERE (WF.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql_1 &= "AND (A.SC_Roles_ID = @SC_Roles_ID)" & vbNewLine

                ' A workflow ID of 0 or less adds no workflow filter, so all workflows of the role
                ' are listed.
                If WF_Workflow_ID_ > 0 Then Sql_1 &= "AND (WFF.WF_Workflow_ID = @WF_Workflow_ID)" & vbNewLine

                Sql_1 &= "" & vbNewLine

                Dim Sql_2 As String = ""
                ' READ UNCOMMITTED lets the query read rows still held by other open transactions
                ' without waiting on their locks.
                Sql_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql_2 &= "SELECT * FROM " & vbNewLine
                Sql_2 &= "(" & Sql_1 & ")Q" & vbNewLine
                ' With (1=1) an empty Where_ adds nothing, and a non-empty one can always begin
                ' with AND.
                Sql_2 &= "WHERE (1=1) " & vbNewLine
                Sql_2 &= Where_ & vbNewLine
                Sql_2 &= "" & vbNewLine

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = 2000

                Cmd.CommandText = Sql_2


                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                    ' This parameter is added every time, even when the workflow filter was left
                    ' out of the text.
                    .Parameters.AddWithValue("@WF_Workflow_ID", WF_Workflow_ID_)

                End With

                Adapter.SelectCommand = Cmd
                Adapter.Fill(Dataset_temp)

                DataTable_Temp = Dataset_temp.Tables(0)

            Catch SqlExc As SqlException
                ErrSql(GetFarsiException(SqlExc))
            Catch ex As Exception
                Throw
            Finally
                Cmd.Dispose()
                Adapter.Dispose()
                Dataset_temp.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return DataTable_Temp
        End Function

        ''' <summary>
        ''' Counts other rows of the current company with the same role and function, leaving out
        ''' RowID_ so an edited row does not match itself. Example: with only (RowID 5, role 2,
        ''' function 7) stored, (5, 2, 7) counts 0 and gives True, while (0, 2, 7) counts 1 and
        ''' gives False.
        ''' </summary>
        Public Function IsUnique_Roles_ID(ByVal RowID_ As Long, ByVal SC_Roles_ID_ As Long, ByVal WF_WorkflowFix_Function_ID_ As Long) As Boolean
            Dim Res As Boolean = False
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim Sql_ As String = ""

                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql_ &= "SELECT COUNT(*) " & vbNewLine
                Sql_ &= "FROM SC_Roles_WF_WorkflowFix_Function A" & vbNewLine
                Sql_ &= "WHERE (A.RowID <> @RowID)" & vbNewLine

                Sql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql_ &= "AND (A.WF_WorkflowFix_Function_ID = @WF_WorkflowFix_Function_ID)" & vbNewLine
                Sql_ &= "AND (A.SC_Roles_ID = @SC_Roles_ID)" & vbNewLine
                Sql_ &= "" & vbNewLine


                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandTimeout = 2000

                Cmd.CommandText = Sql_


                With Cmd
                    .Parameters.AddWithValue("@SC_Roles_ID", SC_Roles_ID_)
                    .Parameters.AddWithValue("@WF_WorkflowFix_Function_ID", WF_WorkflowFix_Function_ID_)

                    .Parameters.AddWithValue("@RowID", RowID_)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With

                ' A null or non-numeric scalar becomes 0, which reads as unique.
                If CLng(GetNumericValue(Cmd.ExecuteScalar(), 0)) = 0 Then
                    Res = True
                Else
                    Res = False
                End If

            Catch SqlExc As SqlException
                ErrSql(GetFarsiException(SqlExc))
            Catch ex As Exception
                ' Res stays False here, so a failed check looks the same as a duplicate to the
                ' caller.
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = CStr(Information.Err.Number)
                Err_.ErrRutine = ClassFullName_ & "IsUnique_Roles_ID"
            Finally
                Cmd.Dispose()

                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            Return Res
        End Function

    End Class
End Namespace
