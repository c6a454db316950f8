Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Workflow
Public Class WF_Reports

    Const ClassFullName_ As String = "ERP_DatabaseLayer.Workflow.WF_Reports."

    ''' <summary>
    ''' Builds one flat row per process step of the current company, joining display names for the
    ''' step's result and status, the left and right functions of its workflow relation, its
    ''' receiver role and user, the previous step's receiver, and the process's workflow and status.
    ''' The optional filters are switched on by flags or by the -1 sentinel. Where_ goes into an
    ''' outer query, so it can filter on output aliases such as WF_Workflow_ID_N.
    ''' </summary>
    Public Function WF_ProcessStep_01(ByVal IsFilterFDate_ As Boolean, ByVal IsShowStartProcessStep_ As Boolean, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal WF_Fix_ProcessStatus_ID_ As Integer, ByVal WF_Fix_ProcessStepStatus_ID_ As Integer, ByVal WF_Process_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        ' A fresh connection is built from CnString here, so this report never runs inside a
        ' caller's transaction.
        Dim Connection_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            Dim Sql_ As String = ""
            Sql_ &= "SELECT " & vbNewLine
            Sql_ &= "A.RowID" & vbNewLine
            Sql_ &= ",A.WF_Process_ID" & vbNewLine
            Sql_ &= ",A.FailDesc" & vbNewLine
            Sql_ &= ",A.FDateInsert" & vbNewLine
            Sql_ &= ",A.FDateUpdate" & vbNewLine
            Sql_ &= ",A.FTimeInsert" & vbNewLine
            Sql_ &= ",A.FTimeUpdate" & vbNewLine
            Sql_ &= ",A.InsertServerDateTime" & vbNewLine
            Sql_ &= ",A.RecordRowID" & vbNewLine
            Sql_ &= ",A.RecordRowID_Previous" & vbNewLine
            Sql_ &= ",A.RowDesc" & vbNewLine
            Sql_ &= ",A.RowUpdateVersion" & vbNewLine
            Sql_ &= ",A.UpdateServerDateTime" & vbNewLine
            Sql_ &= ",A.WF_RecordRowID" & vbNewLine
            Sql_ &= ",A.WF_RecordRowID_Previous" & vbNewLine
            Sql_ &= ",A.WF_Fix_ProcessStepResult_ID" & vbNewLine

            ' The relation that led to this step has a left and a right function, and each side
            ' resolves through its own join chain from WF_WorkflowFix_Function to WF_Fix_Function
            ' to WF_Fix_FunctionType.
            Sql_ &= ",WFR.WF_WorkflowFix_Function_ID_Left" & vbNewLine
            Sql_ &= ",WFR.WF_WorkflowFix_Function_ID_Right" & vbNewLine
            Sql_ &= ",FF_Left.WF_Fix_FunctionType_ID AS WF_Fix_FunctionType_ID_Left" & vbNewLine
            Sql_ &= ",WFFF_Right.WF_Fix_Function_ID AS WF_Fix_Function_ID_Right" & vbNewLine
            Sql_ &= ",P.WF_Workflow_ID AS WF_Workflow_ID" & vbNewLine

            Sql_ &= ",W.RowName AS WF_Workflow_ID_N" & vbNewLine
            Sql_ &= ",FPS.RowName AS WF_Fix_ProcessStatus_ID_N" & vbNewLine
            Sql_ &= ",FPSR.RowName AS WF_Fix_ProcessStepResult_ID_N" & vbNewLine
            Sql_ &= ",FPSS.RowName AS WF_Fix_ProcessStepStatus_ID_N" & vbNewLine
            Sql_ &= ",WFFF_Left.RowName AS WF_WorkflowFix_Function_ID_Left_N" & vbNewLine
            Sql_ &= ",FF_Left.RowName AS WF_Fix_Function_ID_N_Left" & vbNewLine
            Sql_ &= ",FFT_Left.RowName AS WF_Fix_FunctionType_ID_N_Left" & vbNewLine

            Sql_ &= ",WFFF_Right.RowName AS WF_WorkflowFix_Function_ID_Right_N" & vbNewLine
            Sql_ &= ",FF_Right.WF_Fix_FunctionType_ID AS WF_Fix_FunctionType_ID_Right" & vbNewLine
            Sql_ &= ",FF_Right.RowName AS WF_Fix_Function_ID_N_Right" & vbNewLine
            Sql_ &= ",FFT_Right.RowName AS WF_Fix_FunctionType_ID_N_Right" & vbNewLine

            ' These are the receiver names of this step. The _Previous pair below comes from the
            ' receiver of the step reached through PS_P.
            Sql_ &= ",R.RowName AS SC_Roles_ID_Reciver_N" & vbNewLine
            Sql_ &= ",UI.RowName AS SC_UserInfo_ID_Reciver_N" & vbNewLine

            Sql_ &= ",R_P.RowName AS SC_Roles_ID_Reciver_N_Previous" & vbNewLine
            Sql_ &= ",UI_P.RowName AS SC_UserInfo_ID_Reciver_N_Previous" & vbNewLine

            Sql_ &= "FROM WF_ProcessStep A" & vbNewLine

            Sql_ &= "LEFT JOIN WF_Fix_ProcessStepResult FPSR ON A.WF_Fix_ProcessStepResult_ID = FPSR.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_ProcessStepStatus FPSS ON A.WF_Fix_ProcessStepStatus_ID = FPSS.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN WF_WorkflowRelations WFR ON A.WF_WorkflowRelations_ID = WFR.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN WF_WorkflowFix_Function WFFF_Left ON WFR.WF_WorkflowFix_Function_ID_Left = WFFF_Left.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_Function FF_Left ON WFFF_Left.WF_Fix_Function_ID = FF_Left.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_FunctionType FFT_Left ON FF_Left.WF_Fix_FunctionType_ID = FFT_Left.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN WF_WorkflowFix_Function WFFF_Right ON WFR.WF_WorkflowFix_Function_ID_Right = WFFF_Right.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_Function FF_Right ON WFFF_Right.WF_Fix_Function_ID = FF_Right.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_FunctionType FFT_Right ON FF_Right.WF_Fix_FunctionType_ID = FFT_Right.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN SC_Roles R ON A.SC_Roles_ID_Reciver = R.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID_Reciver = UI.RowID" & vbNewLine

            ' This self-join finds the previous step. Because it is a LEFT JOIN, a step with no
            ' previous step still comes back, with its _Previous columns null.
            Sql_ &= "LEFT JOIN WF_ProcessStep PS_P ON A.WF_ProcessStep_ID_Previous = PS_P.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN WF_Fix_ProcessStepResult FPSR_P ON PS_P.WF_Fix_ProcessStepResult_ID = FPSR_P.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_ProcessStepStatus FPSS_P ON PS_P.WF_Fix_ProcessStepStatus_ID = FPSS_P.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN WF_WorkflowRelations WFR_P ON PS_P.WF_WorkflowRelations_ID = WFR_P.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN WF_WorkflowFix_Function WFFF_P_Left ON WFR_P.WF_WorkflowFix_Function_ID_Left = WFFF_P_Left.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_WorkflowFix_Function WFFF_P_Right ON WFR_P.WF_WorkflowFix_Function_ID_Right = WFFF_P_Right.RowID" & vbNewLine


            Sql_ &= "LEFT JOIN WF_Fix_Function FF_P_Left ON WFFF_P_Left.WF_Fix_Function_ID = FF_P_Left.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_FunctionType FFT_P_Left ON FF_P_Left.WF_Fix_FunctionType_ID = FFT_P_Left.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN WF_Fix_Function FF_P_Right ON WFFF_P_Right.WF_Fix_Function_ID = FF_P_Right.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_FunctionType FFT_P_Right ON FF_P_Right.WF_Fix_FunctionType_ID = FFT_P_Right.RowID" & vbNewLine

            Sql_ &= "LEFT JOIN SC_Roles R_P ON PS_P.SC_Roles_ID_Reciver = R_P.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN SC_UserInfo UI_P ON PS_P.SC_UserInfo_ID_Reciver = UI_P.RowID" & vbNewLine

            ' Process status and workflow come from the owning process. When the status filter is
            ' on, any step with no matching process row is dropped, because
            ' P.WF_Fix_ProcessStatus_ID is then null.
            Sql_ &= "LEFT JOIN WF_Process P ON A.WF_Process_ID = P.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Workflow W ON P.WF_Workflow_ID = W.RowID" & vbNewLine
            Sql_ &= "LEFT JOIN WF_Fix_ProcessStatus FPS ON P.WF_Fix_ProcessStatus_ID = FPS.RowID" & vbNewLine

            ' The company condition is always present, so every result is limited to
            ' CurrentCompanyInfo_.RowID.
            Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Start steps are the only rows with a null WF_ProcessStep_ID_Previous. Passing False
            ' removes them, and passing True keeps them.
            If IsShowStartProcessStep_ = False Then
                Sql_ &= "AND (A.WF_ProcessStep_ID_Previous IS NOT NULL) --رکورد مربوط به آغاز در نتایج دو بار نیاید" & vbNewLine
            End If
            ' BETWEEN includes both ends, so FDate_1_ equal to FDate_2_ returns the steps inserted
            ' on that single date.
            If IsFilterFDate_ = True Then
                Sql_ &= "AND (A.FDateInsert BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
            End If
            ' -1 means no filter. For example, 3 adds the condition P.WF_Fix_ProcessStatus_ID = 3,
            ' while -1 adds nothing and returns steps of every process status.
            If WF_Fix_ProcessStatus_ID_ <> -1 Then
                Sql_ &= "AND (P.WF_Fix_ProcessStatus_ID = @WF_Fix_ProcessStatus_ID)" & vbNewLine
            End If
            If WF_Fix_ProcessStepStatus_ID_ <> -1 Then
                Sql_ &= "AND (A.WF_Fix_ProcessStepStatus_ID = @WF_Fix_ProcessStepStatus_ID)" & vbNewLine
            End If
            ' A specific process id limits the report to that process's steps, and -1 leaves all
            ' processes in.
            If WF_Process_ID_ <> -1 Then
                Sql_ &= "AND (A.WF_Process_ID = @WF_Process_ID)" & vbNewLine
            End If
            Sql_ &= "" & vbNewLine

            Dim qSql_ As String = ""
            ' Rows are read without waiting on locks, so changes that are not yet committed can
            ' appear. Wrapping the query as derived table Q lets Where_ refer to the alias names.
            ' Because of WHERE (1=1), Where_ must be empty or start with AND/OR.
            qSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            qSql_ &= "SELECT * FROM " & vbNewLine
            qSql_ &= "(" & Sql_ & ")Q" & vbNewLine
            qSql_ &= "WHERE (1=1) " & vbNewLine
            qSql_ &= Where_ & vbNewLine
            qSql_ &= "" & vbNewLine
            qSql_ &= "" & vbNewLine

            Connection_.Open()
            cmd.Connection = Connection_
            cmd.CommandType = CommandType.Text
            cmd.CommandText = qSql_
            ' CommandTimeout is in seconds, so a long report may run for up to 2000 seconds before
            ' it is aborted.
            cmd.CommandTimeout = 2000
            With cmd
                ' Every parameter is added even when its clause was not appended. SQL Server
                ' accepts declared parameters that the text never uses, so skipped filters cause
                ' no error.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@WF_Fix_ProcessStatus_ID", WF_Fix_ProcessStatus_ID_)
                .Parameters.AddWithValue("@WF_Fix_ProcessStepStatus_ID", WF_Fix_ProcessStepStatus_ID_)
                .Parameters.AddWithValue("@WF_Process_ID", WF_Process_ID_)
            End With
            DataAdapter_.SelectCommand = cmd
            ' Fill puts the single result set into Tables(0), which is returned after the Finally
            ' block.
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "WF_ProcessStep_01"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "WF_ProcessStep_01"
            End With
            Throw
        Finally
            cmd.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return DataSet_.Tables(0)
    End Function
End Class
End Namespace
