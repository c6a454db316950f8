' Restores a SQL Server database from a backup file the user picks, without blocking the form.
' Clicking OK disables the buttons, starts the progress control and runs the restore on a
' background thread. That thread connects to master using a connection string read from a text
' file beside the executable. The worker sets a shared completion flag in its Finally block. The
' progress control's tick handler, running on the UI thread, watches that flag to re-enable the
' form, and closing or cancelling the form exits the application.
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Data.SqlClient
Imports System.Threading
Imports MelriRia.MainSection
Public Class FrmRestoreDB

    Private strBackUpPath_1 As String
    ''' <summary>
    ''' Written by the restore thread and read by the tick handler, which resets it to False so a
    ''' later restore can be tracked again.
    ''' </summary>
    Private IsRestoreComplete_ As Boolean = False
   
    Private Sub UcPrograss1_ProgressTick() Handles UcProgress1.ProgressTick
        If IsRestoreComplete_ Then
            IsRestoreComplete_ = False
            lblWait1.Visible = False
            cmdCancel.Enabled = True
            cmdOk.Enabled = True
            UcProgress1.StopProgress()
        End If
    End Sub

    Private Sub cmdSelectBackUpPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectBackUpPath_1.Click
        Dim SelectBackUpPath As New OpenFileDialog
        SelectBackUpPath.ShowDialog()
        ' A cancelled dialog leaves FileName empty, so the text box keeps its previous path.
        If SelectBackUpPath.FileName <> "" Then txtBackupPath_1.Text = SelectBackUpPath.FileName
        SelectBackUpPath = Nothing

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
        Application.Exit()

    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click

        If Trim(txtBackupPath_1.Text) = "" Then
            MsgBox("فایلی جهت بازیابی انتخاب نشده است", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxRight, "خطا")
            cmdSelectBackUpPath_1.Focus()
            Exit Sub
        End If

        cmdOk.Enabled = False
        cmdCancel.Enabled = False
        lblWait1.Visible = True
        UcProgress1.StartProgress()
        ' Lets the form repaint the disabled buttons and the wait label before the worker starts.
        My.Application.DoEvents()

        ' Copied into a field because the thread entry point takes no arguments.
        strBackUpPath_1 = txtBackupPath_1.Text
        Dim th As New Threading.Thread(AddressOf Restore_DataBase_backUps)
        th.Start()

    End Sub

    Private Sub BackupFrm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Application.Exit()
    End Sub


#Region "Sql Server Backups"


    Private Function Restore_DataBase_backUps() As Boolean

        Dim CnToMasterDB As New SqlConnection
        Dim Flag_IsSuccessful As Boolean = False

        Try
            '******************** Connect **************************
            CnToMasterDB.ConnectionString = System.IO.File.ReadAllText(Application.StartupPath & "\CnStringMasterDB.txt")
            CnToMasterDB.Open()
            '****************** create ***********************
            Dim tmpDBName As String = (New SqlClient.SqlConnection With {.ConnectionString = System.IO.File.ReadAllText(Application.StartupPath & "\CnString.txt")}).Database
            Dim cmd As New SqlCommand With {.Connection = CnToMasterDB, _
                                            .CommandTimeout = 2000, _
                                            .CommandType = CommandType.Text}
            ' Moves the backup's logical files ERPDB and ERPDB_log into a DataBase folder under
            ' the startup path, named after the target database. REPLACE overwrites any existing
            ' database of that name.
            cmd.CommandText = " RESTORE DATABASE @DBName FROM DISK = @BackUpPath WITH File = 1, replace, MOVE 'ERPDB'  TO @MdfPath,  MOVE  'ERPDB_log'  TO @LdfPath"
            cmd.Parameters.AddWithValue("@DBName", tmpDBName)
            cmd.Parameters.AddWithValue("@BackUpPath", strBackUpPath_1)
            cmd.Parameters.AddWithValue("@MdfPath", Application.StartupPath & "\DataBase\" & tmpDBName & ".mdf")
            cmd.Parameters.AddWithValue("@LdfPath", Application.StartupPath & "\DataBase\" & tmpDBName & "_log.LDF")

            cmd.ExecuteNonQuery()
            cmd = Nothing
            '***************************************
            CnToMasterDB.Close()
            CnToMasterDB = Nothing
            Flag_IsSuccessful = True
        Catch ex As Exception
            Flag_IsSuccessful = False
            If CnToMasterDB.State = ConnectionState.Open Then CnToMasterDB.Close()
            ' Runs on the worker thread, so the message box is marshalled to the UI thread with
            ' Invoke.
            Me.Invoke(New Action(Of String)(Sub(m) MsgBox(m, MsgBoxStyle.Critical, "عملیات با شکست مواجه شد")), "عملیات برگرداندن اطلاعات با مشکل مواجه شد،برای حل این مشکل از برنامه خارج شوید و پس از ورود مجدد به برنامه مجددآ عملیات باز گرداندن اطلاعات را تکرار کنید" & vbNewLine & vbNewLine & "شماره خطا  " & Err.Number & vbNewLine & Err.Description)
        Finally
            ' Set in Finally so the form is re-enabled whether the restore succeeded or failed.
            IsRestoreComplete_ = True
            If Flag_IsSuccessful = True Then
                Me.Invoke(New MethodInvoker(Sub() MsgBox("عملیات بازگرداندن اطلاعات با موفقیت انجام شد", MsgBoxStyle.Information, "اتمام عملیات")))
            End If
        End Try

        Return Flag_IsSuccessful

    End Function
   
#End Region

End Class
