' The main MDI window. On load it brings the database tables up to date, shows the running version
' and builds a panel of draggable buttons, one per column returned by the main query. It then
' fills the report grid. The field buttons are rebuilt whenever the search text changes. Dragging
' one hands "caption,type name" text to whatever drop target accepts it. Opening a report from the
' grid brings forward a child window already named for that report, or creates a new FrmBI child
' in edit mode, while the window menu arranges, minimizes or closes the MDI children.
Imports System.Windows.Forms
Imports PrilaLia.BI_DbLayer
Imports WelmeviaLibrary

Public Class FrmMain

    Private Sub ThisForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub
    Private Sub ThisForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                Case Keys.F2
                    Exit Sub
                Case Keys.F3
            End Select
        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Any exception escaping the load sequence is only recorded in LastErrorDesc_, not shown, so
    ''' the form still opens with whatever part of the setup completed.
    ''' </summary>
    Private Sub ThisForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            FormLoadEvents()
        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub
    Private Sub txtSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
        Try
            ' Each old button is disposed from the last index down, because disposing a control
            ' removes it from the collection and a forward loop would skip every other one. Clear
            ' then empties anything left before the panel is rebuilt.
            For i As Integer = Me.Panel_Fields.Controls.Count - 1 To 0 Step -1
                Me.Panel_Fields.Controls(i).Dispose()
            Next
            Me.Panel_Fields.Controls.Clear()
            ' The trimmed search text is the filter. An empty box rebuilds the buttons for every
            ' column.
            Add_Fields(Me.txtSearch.Text.Trim())
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
    ''' <summary>
    ''' Every keystroke in the report search box re-queries the database through
    ''' Fill_Grid_PrilaLia_Report.
    ''' </summary>
    Private Sub txtSearch_PrilaLia_Report_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearch_PrilaLia_Report.TextChanged
        Fill_Grid_PrilaLia_Report()
    End Sub
    Private Sub cboIsActive_PrilaLia_Report_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboIsActive_PrilaLia_Report.SelectedIndexChanged
        Fill_Grid_PrilaLia_Report()
    End Sub
    Private Sub GridEX_PrilaLia_Report_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles GridEX_PrilaLia_Report.KeyDown
        Select Case e.KeyCode
            Case Keys.Home
                ' Home and End move only when the grid has rows, so an empty grid ignores them.
                If GridEX_PrilaLia_Report.RowCount > 0 Then GridEX_PrilaLia_Report.MoveFirst()
            Case Keys.End
                If GridEX_PrilaLia_Report.RowCount > 0 Then GridEX_PrilaLia_Report.MoveLast()
        End Select
    End Sub
    Private Sub GridEX_PrilaLia_Report_RowDoubleClick(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.RowActionEventArgs) Handles GridEX_PrilaLia_Report.RowDoubleClick
        ' Double-clicking goes through the view button so both paths share the same row checks.
        btnViewReport.PerformClick()
    End Sub
    Private Sub GridEX_PrilaLia_Report_ColumnButtonClick(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.ColumnActionEventArgs) Handles GridEX_PrilaLia_Report.ColumnButtonClick
    End Sub

    Private Sub btnViewReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewReport.Click
        ' These three guards stop on an empty grid, a missing current row, or a current row whose
        ' index is below zero.
        If GridEX_PrilaLia_Report.RowCount = 0 Then Exit Sub
        If GridEX_PrilaLia_Report.CurrentRow Is Nothing Then Exit Sub
        If GridEX_PrilaLia_Report.CurrentRow.RowIndex < 0 Then Exit Sub
        ' A non-numeric RowID cell falls back to -1, and a missing RowName falls back to an empty
        ' string, which becomes the window title.
        Dim RowID As Int64 = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(GridEX_PrilaLia_Report.CurrentRow.Cells("RowID").Value, -1))
        Dim RowName As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(GridEX_PrilaLia_Report.CurrentRow.Cells("RowName").Value, "")
        ' The window name identifies the report, e.g. RowID 12 gives "FrmBI_12", so the loop below
        ' finds an open window for the same report.
        Dim uniqName As String = "FrmBI_" & RowID
        ' If a window with that name is already open, it is shown and focused instead of opening a
        ' second copy.
        For Each f As Form In Application.OpenForms
            If f.Name = uniqName Then
                f.Show()
                f.Focus()
                Exit Sub
            End If
        Next
        ' The new child gets the unique name so later lookups find it. It also gets this form as
        ' its MDI parent and caller, plus the report id and edit mode.
        Dim Dlg As New FrmBI
        With Dlg
            .Name = uniqName
            .MdiParent = Me
            .MdiParentForm_ = Me
            .CalledForm_ = Me
            .RowID_ = RowID
            .FormMode_ = Enums.FrmNewEditModes.EditMode
            .Text = RowName
            .Show()
            .Focus()
        End With
    End Sub
    Private Sub tolArrangeIcons_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tolArrangeIcons.Click
        Me.LayoutMdi(System.Windows.Forms.MdiLayout.ArrangeIcons)
    End Sub
    Private Sub tolTileVertical_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tolTileVertical.Click
        Me.LayoutMdi(System.Windows.Forms.MdiLayout.TileVertical)
    End Sub
    Private Sub tolTileHorizontal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tolTileHorizontal.Click
        Me.LayoutMdi(System.Windows.Forms.MdiLayout.TileHorizontal)
    End Sub
    Private Sub tolCascade_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tolCascade.Click
        Me.LayoutMdi(System.Windows.Forms.MdiLayout.Cascade)
    End Sub
    Private Sub tolWindows_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tolWindows.Click
        Me.tolWindows.Expanded = True
    End Sub
    Private Sub tolCloseAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tolCloseAll.Click
        ' MdiChildren returns an array, so closing children while looping does not disturb the
        ' iteration.
        For Each frmChild As Form In MdiChildren
            frmChild.Close()
        Next
    End Sub
    Private Sub tolMinimizeAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tolMinimizeAll.Click
        For Each frmChild As Form In MdiChildren
            If frmChild.WindowState <> Windows.Forms.FormWindowState.Minimized Then
                frmChild.WindowState = Windows.Forms.FormWindowState.Minimized
            End If
        Next
    End Sub
    Private Sub Bar2_ItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles Bar2.ItemClick
        Try
            ' This restores the active child only when it is minimized. With no active child, the
            ' resulting exception is swallowed and the click does nothing.
            If ActiveMdiChild.WindowState = FormWindowState.Minimized Then
                ActiveMdiChild.WindowState = FormWindowState.Normal
                Exit Sub
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub mnuFrmBI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFrmBI.Click
        Show_New_FrmBI()
    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ' The program closes unless the user answers No.
        If Msg.Question("آیا از نرم افزار هوش تجاری راهکار خارج می شوید", "تایید خروج") = MsgBoxResult.No Then Exit Sub
        Me.Close()
    End Sub
    Private Sub btnSoftwareVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSoftwareVersion.Click
        Dim FrmVersion As New About
        FrmVersion.ShowDialog()
    End Sub
    Private Sub FormLoadEvents()
        ' The schema update runs first because both the field list and the report grid query these
        ' tables.
        Update_DB_Structure()
        '-----------------------------------------------
        Try
            ' The version is the running program's; on any failure the button keeps its designer text.
            Dim myassembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim myassemblyName As System.Reflection.AssemblyName = myassembly.GetName()
            Dim myversion As System.Version = myassemblyName.Version
            btnSoftwareVersion.Text = "  نسخه نرم افزار : " & myversion.ToString
        Catch ex As Exception
        End Try
        '-----------------------------------------------
        dtFields = New DataTable
        Add_Fields("")
        ' Moving the selection to index 0 raises SelectedIndexChanged when the index actually
        ' changes, and that handler fills the report grid.
        Me.cboIsActive_PrilaLia_Report.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Returns True once the buttons are built, and False if anything throws.
    ''' </summary>
    Private Function Add_Fields(ByVal FieldName_ As String) As Boolean
        Add_Fields = False
        Try
            ' The column list is fetched only once. The "1=0" condition makes the main query
            ' return no rows but still report every column with its caption and type.
            If dtFields.Columns.Count = 0 Then
                Dim S As New PrilaLia.SharedSQL.SharedSQL
                dtFields = S.Select_As_DataTable(Main_Select, "AND (1=0) ")
            End If
            ' Here x_1 is the vertical position and y_1 the horizontal margin. Each button is the
            ' panel width minus 6 wide and 23 high.
            Dim x_1 As Integer = 3
            Dim y_1 As Integer = 3
            Dim w_1 As Integer = Me.Panel_Fields.Width - (2 * y_1)
            Dim h_1 As Integer = 23

            For i As Integer = 0 To dtFields.Columns.Count - 1
                ' The filter is a case-sensitive substring match on the column caption;
                ' non-matching columns get no button.
                If FieldName_.Trim().Length > 0 Then
                    If Not dtFields.Columns(i).Caption.Contains(FieldName_.Trim()) Then Continue For
                End If

                Dim newbtn As New DevComponents.DotNetBar.ButtonX()
                With newbtn
                    .AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
                    .Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
                    .ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
                    .Location = New System.Drawing.Point(y_1, x_1)
                    .Name = "btn_Filed_" & i.ToString
                    .Size = New System.Drawing.Size(w_1, h_1)
                    .TabIndex = 0
                    .Text = dtFields.Columns(i).Caption
                    ' The Tag holds the column's full .NET type name, e.g. "System.Decimal", and
                    ' travels with the dragged text.
                    Dim IsNumeric As String = dtFields.Columns(i).DataType.ToString
                    .Tag = IsNumeric
                    .ImagePosition = DevComponents.DotNetBar.eImagePosition.Right
                    ' Only these six numeric types get the sigma image. Other types, such as
                    ' System.Int16 or System.String, get none.
                    If IsNumeric.ToUpper = "System.Int64".ToUpper Or _
                       IsNumeric.ToUpper = "System.Decimal".ToUpper Or _
                       IsNumeric.ToUpper = "System.Double".ToUpper Or _
                       IsNumeric.ToUpper = "System.Int32".ToUpper Or _
                       IsNumeric.ToUpper = "System.Byte".ToUpper Or _
                       IsNumeric.ToUpper = "System.Single".ToUpper Then
                        .Image = My.Resources.Resources.Sigma_16
                    End If
                    ' Each button starts 24 pixels below the previous one, e.g. tops at 3, 27, 51.
                    x_1 = x_1 + h_1 + 1
                End With

                ' Every rebuilt button gets the two drag handlers, which work together through the
                ' mouse-down flag.
                AddHandler newbtn.MouseDown, AddressOf ButtonItem_Filed_MouseDown
                AddHandler newbtn.MouseMove, AddressOf ButtonItem_Filed_MouseMove
                Me.Panel_Fields.Controls.Add(newbtn)
            Next
            Add_Fields = True
        Catch ex As Exception
            ' The error is both recorded and shown, and the function returns False.
            LastErrorDesc_ = ex.Message
            Msg.Err(ex.Message, "خطا")
        End Try
    End Function
    ''' <summary>
    ''' The flag is set on mouse down and cleared before the drag starts, so one press starts at most one
    ''' drag.
    ''' </summary>
    Private ButtonItem_Filed_MouseIsDown As Boolean = False
    Private Sub ButtonItem_Filed_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ButtonItem_Filed_MouseIsDown = True
    End Sub
    Private Sub ButtonItem_Filed_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The drag starts on the first mouse move after a press. The payload joins caption and
        ' type with a comma, e.g. "Amount,System.Decimal".
        If ButtonItem_Filed_MouseIsDown Then
            ButtonItem_Filed_MouseIsDown = False
            Dim FieldName As String = sender.Text
            Dim mytag As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(sender.tag, "")
            sender.DoDragDrop(FieldName & "," & mytag, DragDropEffects.All)
        End If
    End Sub
    Private Sub Show_New_FrmBI()
        ' The menu always opens a fresh, empty window, with no report id and no edit mode set.
        Dim Dlg As New FrmBI
        With Dlg
            .MdiParent = Me
            .MdiParentForm_ = Me
            .CalledForm_ = Me
            .Show()
            .Focus()
        End With
    End Sub
    Public Sub Fill_Grid_PrilaLia_Report()
        Try
            Dim Dt As DataTable
            Dim R As New PrilaLia_Report
            ' The query gets the active-filter index, PrilaLia_UniqName, the trimmed search text
            ' and an empty final argument, and its result replaces the grid's data source. Any
            ' failure is shown to the user.
            Dt = R.Select_All(cboIsActive_PrilaLia_Report.SelectedIndex, PrilaLia_UniqName, txtSearch_PrilaLia_Report.Text.Trim(), "")
            GridEX_PrilaLia_Report.DataSource = Dt
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
    Private Sub Update_DB_Structure()
        Try
            ' Each of the four tables is created if absent, then has any missing columns added.
            ' All four share one Try, so a failure stops the update for the remaining tables.
            Dim R As New PrilaLia_Report
            R.CreateTableIfNotExist()
            R.AddColumnsIfNotExist()

            Dim F As New PrilaLia_Fields
            F.CreateTableIfNotExist()
            F.AddColumnsIfNotExist()

            Dim BasicF As New PrilaLia_BasicFilter
            BasicF.CreateTableIfNotExist()
            BasicF.AddColumnsIfNotExist()

            Dim AdvanceF As New PrilaLia_AdvancedFilter
            AdvanceF.CreateTableIfNotExist()
            AdvanceF.AddColumnsIfNotExist()
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

End Class
