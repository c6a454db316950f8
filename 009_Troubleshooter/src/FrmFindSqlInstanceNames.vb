Imports System.Data.Sql

''' <summary>
''' Lists the SQL Server instances that answer on the network (SQL Server Browser), for when the
''' services of this machine give none; the one picked goes to the main form's server box.
''' </summary>
Public Class FrmFindSqlInstanceNames

    Private Sub FrmFindSqlInstanceNames_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim dt As DataTable
        Try
            Me.Cursor = Cursors.WaitCursor
            Me.lstInstances.Items.Clear()
            dt = SqlDataSourceEnumerator.Instance.GetDataSources
            For Each row As DataRow In dt.Rows
                If row("InstanceName").ToString.Trim.Length > 0 Then
                    Me.lstInstances.Items.Add(row("ServerName").ToString & "\" & row("InstanceName").ToString)
                Else
                    Me.lstInstances.Items.Add(row("ServerName").ToString)
                End If
            Next
            dt.Dispose()
        Catch ex As Exception
            MsgBox("خطا در بازیابی اسامی سرورهای پایگاه داده" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxRight, "خطا")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click, lstInstances.DoubleClick
        If Me.lstInstances.SelectedIndex < 0 Then Exit Sub
        FrmConnectionStringBuilder.cboSqlServerInstances.Text = Me.lstInstances.SelectedItem.ToString
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
