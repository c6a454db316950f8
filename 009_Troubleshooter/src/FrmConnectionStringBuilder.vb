' Lets the user pick a SQL Server instance and an authentication mode, then builds two connection
' strings from templates and saves them as text files beside the executable. Instance names come
' from a scan of local Windows services, with "." always added first. Saving takes one template
' from Common according to the chosen mode and fills its placeholders twice, once for the ERPDB
' database and once for master. It then rewrites CnString.txt and CnStringMasterDB.txt. Two other
' buttons open forms that help find the server name by hand.
Imports System.ServiceProcess
Imports System.IO
Imports System.Data.Sql

Public Class FrmConnectionStringBuilder
    Private Sub btnGet_SqlServerInstances_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGet_SqlServerInstances.Click
        ' The button stays disabled while the scan runs, which blocks a second click.
        ' Get_SqlServerInstances catches its own exceptions, so the button is enabled again after
        ' a failed scan too.
        btnGet_SqlServerInstances.Enabled = False
        Get_SqlServerInstances()
        btnGet_SqlServerInstances.Enabled = True
    End Sub
    Private Sub optWindowsAuthentication_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optWindowsAuthentication.CheckedChanged, optSqlServerAuthentication.CheckedChanged
        ' Both radio buttons share this handler. The SQL login group is visible only while SQL
        ' Server authentication is checked.
        Me.GroupBox_SqlAuthentication.Visible = optSqlServerAuthentication.Checked
    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' The whole form is locked while the files are written, and Finally unlocks it even if
            ' a file step throws.
            Me.Enabled = False
            Dim MainCN As String = ""
            Dim MasterCN As String = ""
            If Me.optWindowsAuthentication.Checked = True Then
                MainCN = Common.ConnectionString_WindowsAuthentication
                MasterCN = Common.ConnectionString_WindowsAuthentication
            Else
                MainCN = Common.ConnectionString_SqlServerAuthentication
                MasterCN = Common.ConnectionString_SqlServerAuthentication
            End If
            ' Replace substitutes every occurrence of a placeholder and leaves the string
            ' unchanged if the placeholder is absent. The user name and password are substituted
            ' in both modes, but they end up in the string only if the chosen template contains
            ' their placeholders.
            MainCN = Replace(MainCN, "**SqlInstanceName**", Me.cboSqlServerInstances.Text)
            MainCN = Replace(MainCN, "**DatabaseName**", "ERPDB")
            MainCN = Replace(MainCN, "**SqlUserName**", Me.txtUserName.Text)
            MainCN = Replace(MainCN, "**SqlUserPassword**", Me.txtPassword.Text)
            '----------------------------------------------------
            MasterCN = Replace(MasterCN, "**SqlInstanceName**", Me.cboSqlServerInstances.Text)
            ' The master string uses the same template and the same values as the main one, so
            ' both files name the same server and credentials and differ only in the database.
            MasterCN = Replace(MasterCN, "**DatabaseName**", "master")
            MasterCN = Replace(MasterCN, "**SqlUserName**", Me.txtUserName.Text)
            MasterCN = Replace(MasterCN, "**SqlUserPassword**", Me.txtPassword.Text)
            '----------------------------------------------------
            If File.Exists(Application.StartupPath & "\CnString.txt") Then
                File.Delete(Application.StartupPath & "\CnString.txt")
            End If
            File.WriteAllText(Application.StartupPath & "\CnString.txt", MainCN)
            '---------------------------------------------------
            If File.Exists(Application.StartupPath & "\CnStringMasterDB.txt") Then
                File.Delete(Application.StartupPath & "\CnStringMasterDB.txt")
            End If
            File.WriteAllText(Application.StartupPath & "\CnStringMasterDB.txt", MasterCN)
            '---------------------------------------------------
            MsgBox("عملیات ذخیره سازی با موفقیت انجام شد", MsgBoxStyle.Question + MsgBoxStyle.MsgBoxRight + MsgBoxStyle.Critical, "اتمام عملیات")
        Catch ex As Exception
            MsgBox("خطا در ایجاد فایل مربوط به تنظیمات اتصال به پایگاه داده" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxRight, "اتمام عملیات")
        Finally
            Me.Enabled = True
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnCMD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCMD.Click
        Try
            ' Show uses the form's default instance, so repeated clicks bring up the same form
            ' object.
            FrmHelpFindServerNameManually.Show()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        FrmFindSqlInstanceNames.Show()
    End Sub

    ''' <summary>
    ''' This routine lists servers through SqlDataSourceEnumerator, which returns a table with
    ''' ServerName and InstanceName columns. A row with ServerName PC1 and InstanceName SQLEXPRESS
    ''' becomes "PC1\SQLEXPRESS", and an empty instance name leaves just "PC1".
    ''' </summary>
    Private Sub Get_SqlServerInstances__()
        Dim dt As DataTable
        Try
            Me.Enabled = False
            Me.cboSqlServerInstances.Enabled = False
            Me.cboSqlServerInstances.Items.Clear()
            Me.cboSqlServerInstances.Items.Add(".")
            dt = SqlDataSourceEnumerator.Instance.GetDataSources

            For Each row As DataRow In dt.Rows
                Dim strServerName As String = ""
                Dim strInstanceName As String = ""
                Dim strCompleteServerName As String = ""
                strServerName = row("ServerName").ToString
                strInstanceName = row("InstanceName").ToString

                If strInstanceName.Trim.Length > 0 Then
                    strCompleteServerName = strServerName & "\" & strInstanceName
                Else
                    strCompleteServerName = strServerName
                End If
                Me.cboSqlServerInstances.Items.Add(strCompleteServerName)
            Next
            dt.Dispose()
            ' Index 0 is always the "." entry added above.
            cboSqlServerInstances.SelectedIndex = 0
        Catch ex As Exception
            MsgBox("خطا در بازیابی اسامی سرورهای پایگاه داده" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Question + MsgBoxStyle.MsgBoxRight + MsgBoxStyle.Critical, "خطا")
        Finally
            Me.cboSqlServerInstances.Enabled = True
            Me.Enabled = True
        End Try
    End Sub

    Private Sub Get_SqlServerInstances()
        Try
            Me.Enabled = False
            Me.cboSqlServerInstances.Enabled = False
            Me.cboSqlServerInstances.Items.Clear()
            Me.cboSqlServerInstances.Items.Add(".")
            '----------------------------------------------------------------------------------------------------
            For Each s As ServiceController In ServiceController.GetServices()
                If Not (s Is Nothing) Then
                    '----------------------------------------------------------------------------------------------------
                    If s.ServiceName.Contains("MSSQL") Then
                        cboSqlServerInstances.Items.Add(My.Computer.Name & "\" & s.ServiceName.Replace("MSSQL$", ""))
                    End If
                    '----------------------------------------------------------------------------------------------------
                    If s.ServiceName.Contains("SQL Server") Then
                        ' Names that match here are added with the full service name and no prefix
                        ' removed.
                        cboSqlServerInstances.Items.Add(My.Computer.Name & "\" & s.ServiceName)
                    End If
                End If
            Next
            '----------------------------------------------------------------------------------------------------
            cboSqlServerInstances.SelectedIndex = 0
            '----------------------------------------------------------------------------------------------------
        Catch ex As Exception
            MsgBox("خطا در بازیابی اسامی سرورهای پایگاه داده" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Question + MsgBoxStyle.MsgBoxRight + MsgBoxStyle.Critical, "خطا")
        Finally
            Me.cboSqlServerInstances.Enabled = True
            Me.Enabled = True
        End Try
    End Sub

End Class
