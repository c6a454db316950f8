' Runs SQL typed by the user against the database in PublicVariables.CnString. The combo box picks
' the path: either fill a grid with the returned rows, or execute a command and report how many
' rows it affected. Both paths open their own connection, switch to the grid or message tab, and
' close the connection in Finally. A serial tab fills two boxes from clsComputerInfo when it is
' first opened.
Imports System.Data.SqlClient
Imports System.Data.Odbc


Public Class FrmQuery

    Private Sub FrmQuery_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Index 0 makes the grid query the default, so Run works before the combo is touched.
        cboExecuteOrSelect.SelectedIndex = 0
    End Sub

    Private Sub btnRun_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRun.Click
        ' Index 0 goes to RunQuery and index 1 to ExecteNonQuery; any other index does nothing,
        ' and both Boolean results are ignored.
        Select Case Me.cboExecuteOrSelect.SelectedIndex
            Case Is = 0
                RunQuery()
            Case Is = 1
                ExecteNonQuery()
            Case Else

        End Select
    End Sub


    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        If TabControl1.SelectedTab Is TabSerial Then
            ' The serial lookups run only while the box is empty, so later visits keep the first
            ' result.
            If txtSerial_ERP.Text.Trim.Length = 0 Then
                txtSerial_ERP.Text = "Please wait..."
                txtSerial_ERP.Text = clsComputerInfo.GetPc_Serial_Combined(False)

                txtSerial_POS.Text = "Please wait..."
                txtSerial_POS.Text = clsComputerInfo.GetPc_Serial_Combined(True)
            End If
        End If
    End Sub


    Private Sub FrmQuery_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' End stops the process outright after Application.Exit, so closing this form ends the
        ' whole program.
        Application.Exit()
        End
    End Sub

    Private Function RunQuery() As Boolean

        RunQuery = False

        txtMessages.Text = ""
        DataGridView1.DataSource = Nothing

        Dim cn As New SqlConnection
        Dim sqlDa As New SqlDataAdapter
        Dim ds As New DataSet
        Dim sqlCmd As New SqlCommand

        Dim strQuery As String = ""
        ' A selection runs only the highlighted part; for example, with two statements in the box,
        ' selecting the second runs just that one.
        If txtQuery.SelectedText.Length > 0 Then

            strQuery = txtQuery.SelectedText
        Else

            strQuery = txtQuery.Text

        End If

        Try
            ' This tests the whole text, not the selection; Exit Function still passes through
            ' Finally, so the count label shows the cleared grid.
            If txtQuery.Text.Trim = String.Empty Then
                RunQuery = False
                Exit Function
            End If

            cn.ConnectionString = PublicVariables.CnString
            cn.Open()
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strQuery
            sqlCmd.Connection = cn

            sqlDa.SelectCommand = sqlCmd
            Dim dt As New DataTable
            ' Fill opens no connection itself here, and only the first result set lands in the
            ' table.
            sqlDa.Fill(dt)
            DataGridView1.DataSource = dt

            Me.TabControl1.SelectedTab = Me.TabControl1.TabPages("TabGrid")
            RunQuery = True
        Catch sqlEx As SqlException
            RunQuery = False
            txtMessages.Text = sqlEx.Message
            Me.TabControl1.SelectedTab = Me.TabControl1.TabPages("TabMessage")
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            lblRowCounts.Text = " Count : " & DataGridView1.RowCount.ToString

        End Try
        txtQuery.Focus()
    End Function


    Private Function ExecteNonQuery() As Boolean

        ExecteNonQuery = False

        txtMessages.Text = ""
        DataGridView1.DataSource = Nothing

        Dim cn As New SqlConnection
        Dim sqlCmd As New SqlCommand

        Dim strQuery As String = ""

        ' The selection is ignored here, and the whole text always runs.
        strQuery = txtQuery.Text

        Try
            If txtQuery.Text.Trim = String.Empty Then
                ExecteNonQuery = False
                Exit Function
            End If
            cn.ConnectionString = PublicVariables.CnString
            cn.Open()
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strQuery
            sqlCmd.Connection = cn

            Me.TabControl1.SelectedTab = Me.TabControl1.TabPages("TabMessage")
            ' ExecuteNonQuery returns -1 for statements that change no rows, such as DDL.
            Dim AfectedCount As Integer = sqlCmd.ExecuteNonQuery
            txtMessages.Text = "Count Afected Rows : " & AfectedCount.ToString
            ExecteNonQuery = True
        Catch sqlEx As SqlException
            ExecteNonQuery = False
            txtMessages.Text = sqlEx.Message
            Me.TabControl1.SelectedTab = Me.TabControl1.TabPages("TabMessage")
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        txtQuery.Focus()
    End Function
End Class
