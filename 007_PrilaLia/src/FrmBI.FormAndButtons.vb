' Event handlers for the FrmBI form that manage four field lists (rows, data, columns and filter),
' each held in its own DataTable and shown in a combo box. Fields arrive by drag and drop as
' "alias,name" text and are appended through the matching dtColumns_*_Add routine. They leave
' through the delete buttons, which also clear that field's stored filters. The basic and advanced
' filtering controls write their choices into per-list filter tables keyed by FieldName. Every
' change to a list or a filter ends by calling Create_Main_Select, so the main query is rebuilt
' only after the tables are already up to date.
Imports System.Data.SqlClient
Imports Janus.Windows.GridEX
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Msg
Imports WelmeviaLibrary.OfficeReports
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.DB
Imports Janus.Windows.GridEX.EditControls.FilterEditor
Imports Janus.Windows.GridEX.Export
Imports MelriRia.CasheText
Imports Dundas.Charting.WinControl
Imports System.Windows.Forms
Imports System.Drawing


Partial Public Class FrmBI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Thin wrapper over the IsShowMaximized_ field. Nothing in this file reads it, so setting it
    ''' only takes effect where other members of the class consult it.
    ''' </summary>
    Public Property IsShowMaximized() As Boolean
        Get
            Return IsShowMaximized_
        End Get
        Set(ByVal value As Boolean)
            IsShowMaximized_ = value
        End Set
    End Property

    ''' <summary>
    ''' Settings are saved on every close attempt. A failure is only recorded in LastErrorDesc_ and
    ''' does not cancel the close, so the form still closes even when the save throws.
    ''' </summary>
    Private Sub ThisForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Any exception from SaveSettings stops here and is not shown to the user; only the
            ' last message is kept.
            SaveSettings()
        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub ThisForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                Case Keys.F2
                Case Keys.F3
            End Select
        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Load work is delegated to FormLoadEvents. Its errors are kept in LastErrorDesc_ rather than
    ''' shown in a message, so the form can still open after a partial load.
    ''' </summary>
    Private Sub ThisForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            FormLoadEvents()
        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Drop target for the row-field list. The dragged text must contain at least one comma: the
    ''' part before the first comma is taken as the alias and the next part as the field name.
    ''' </summary>
    Private Sub PanelEx_Rows_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Rows.DragDrop
        Try
            Dim Str_ As String
            ' The drag data is read as plain text, so the drag source must put its payload in
            ' DataFormats.Text. Any other format gives Nothing here.
            Str_ = e.Data.GetData(DataFormats.Text)
            Dim myArray() As String
            ' Split with "," yields the parts in order. For example, "A,B" gives ("A", "B"), and
            ' "A,B,C" gives ("A", "B", "C"), where "C" is ignored by the two assignments below.
            myArray = Split(Str_, ",")
            Dim FldName, FldAlias As String
            ' Text with no comma yields a one-element array, so reading myArray(1) throws
            ' IndexOutOfRangeException. That exception is reported through Msg.Err and no field is
            ' added.
            FldAlias = myArray(0)
            FldName = myArray(1)
            ' The row table, its combo and any rebuild of the query are handled inside
            ' dtColumns_Rows_Add; this handler only parses the payload.
            dtColumns_Rows_Add(FldAlias, FldName)
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Every drag entering the panel is accepted as a Move, whatever data it carries; a bad payload
    ''' is only rejected later in DragDrop.
    ''' </summary>
    Private Sub PanelEx_Rows_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Rows.DragEnter
        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Same "alias,name" parsing as the row panel, but the parsed field goes into the data-field
    ''' list.
    ''' </summary>
    Private Sub PanelEx_Data_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Data.DragDrop
        Try
            Dim Str_ As String
            Str_ = e.Data.GetData(DataFormats.Text)
            Dim myArray() As String
            myArray = Split(Str_, ",")
            Dim FldName, FldAlias As String
            FldAlias = myArray(0)
            FldName = myArray(1)
            dtColumns_Data_Add(FldAlias, FldName)
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub PanelEx_Data_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Data.DragEnter
        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Same "alias,name" parsing as the row panel, but the parsed field goes into the column-field
    ''' list.
    ''' </summary>
    Private Sub PanelEx_Columns_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Columns.DragDrop
        Try
            Dim Str_ As String
            Str_ = e.Data.GetData(DataFormats.Text)
            Dim myArray() As String
            myArray = Split(Str_, ",")
            Dim FldName, FldAlias As String
            FldAlias = myArray(0)
            FldName = myArray(1)
            dtColumns_Columns_Add(FldAlias, FldName)
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub PanelEx_Columns_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Columns.DragEnter
        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Same "alias,name" parsing as the row panel, but the parsed field goes into the filter-field
    ''' list.
    ''' </summary>
    Private Sub PanelEx_Filter_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Filter.DragDrop
        Try
            Dim Str_ As String
            Str_ = e.Data.GetData(DataFormats.Text)
            Dim myArray() As String
            myArray = Split(Str_, ",")
            Dim FldName, FldAlias As String
            FldAlias = myArray(0)
            FldName = myArray(1)
            dtColumns_Filter_Add(FldAlias, FldName)
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub PanelEx_Filter_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PanelEx_Filter.DragEnter
        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub btnDelete_dtColumns_Rows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete_dtColumns_Rows.Click
        ' The combo index is used directly as the row position. This requires an item to be
        ' selected and the combo order to match the table's row order.
        ' The field's filters go with it, so they are not saved again.
        If cbo_dtColumns_Rows.SelectedIndex < 0 Then Return
        ' FieldName is read before the row is deleted, because after Delete and AcceptChanges the
        ' row at this index is gone or holds the next field.
        Dim FieldName As String = GetStringValue(dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FieldName"), "")
        Delete_FiledFilters_From_dtColumns_Rows_BasicFilter(FieldName)
        Delete_FiledFilters_From_dtColumns_Rows_AdvancedFilter(FieldName)
        ' The filter rows for this field are removed first, while FieldName still names a field in
        ' the list.
        dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Delete()
        ' AcceptChanges turns the Delete mark into a real removal. The later rows then move up one
        ' position, so the combo rebuilt next keeps its index equal to the row position.
        dtColumns_Rows.AcceptChanges()
        ' The combo is refilled from the table so that its indexes match the shortened row order.
        ' Without this, the next delete or filter would address the wrong row.
        Fill_Combo_cbodtColumns_Rows()
        ' The main select is rebuilt last, after both the field list and its filter tables have
        ' been changed.
        Create_Main_Select()
    End Sub

    Private Sub btnDelete_dtColumns_Data_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete_dtColumns_Data.Click
        ' The same rule as the row delete: a combo item must be selected, and the combo index is
        ' the row position.
        ' The field's filters go with it, so they are not saved again.
        If cbo_dtColumns_Data.SelectedIndex < 0 Then Return
        ' As in the row delete, FieldName is taken before the row is removed, because the index is
        ' reused by the next row afterwards.
        Dim FieldName As String = GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FieldName"), "")
        Delete_FiledFilters_From_dtColumns_Data_BasicFilter(FieldName)
        Delete_FiledFilters_From_dtColumns_Data_AdvancedFilter(FieldName)
        dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Delete()
        dtColumns_Data.AcceptChanges()
        Fill_Combo_cbodtColumns_Data()
        Create_Main_Select()
    End Sub

    Private Sub btnDelete_dtColumns_Columns_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete_dtColumns_Columns.Click
        ' The same rule as the row delete: a combo item must be selected, and the combo index is
        ' the row position.
        ' The field's filters go with it, so they are not saved again.
        If cbo_dtColumns_Columns.SelectedIndex < 0 Then Return
        ' As in the row delete, FieldName is taken before the row is removed, because the index is
        ' reused by the next row afterwards.
        Dim FieldName As String = GetStringValue(dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FieldName"), "")
        Delete_FiledFilters_From_dtColumns_Columns_BasicFilter(FieldName)
        Delete_FiledFilters_From_dtColumns_Columns_AdvancedFilter(FieldName)
        dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Delete()
        dtColumns_Columns.AcceptChanges()
        Fill_Combo_cbodtColumns_Columns()
        Create_Main_Select()
    End Sub

    Private Sub btnDelete_dtColumns_Filter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete_dtColumns_Filter.Click
        ' The same rule as the row delete: a combo item must be selected, and the combo index is
        ' the row position.
        ' The field's filters go with it, so they are not saved again.
        If cbo_dtColumns_Filter.SelectedIndex < 0 Then Return
        ' As in the row delete, FieldName is taken before the row is removed, because the index is
        ' reused by the next row afterwards.
        Dim FieldName As String = GetStringValue(dtColumns_Filter.Rows(cbo_dtColumns_Filter.SelectedIndex).Item("FieldName"), "")
        Delete_FiledFilters_From_dtColumns_Filter_BasicFilter(FieldName)
        Delete_FiledFilters_From_dtColumns_Filter_AdvancedFilter(FieldName)
        dtColumns_Filter.Rows(cbo_dtColumns_Filter.SelectedIndex).Delete()
        dtColumns_Filter.AcceptChanges()
        Fill_Combo_cbodtColumns_Filter()
        Create_Main_Select()
    End Sub

    ''' <summary>
    ''' The button's checked state and the collapsed state are each flipped on their own. They stay
    ''' in step only if they started in matching states.
    ''' </summary>
    Private Sub btnShowHideSplitContainer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowHideSplitContainer.Click
        btnShowHideSplitContainer.Checked = Not btnShowHideSplitContainer.Checked
        SplitContainer1.Panel1Collapsed = Not SplitContainer1.Panel1Collapsed
    End Sub

    ''' <summary>
    ''' The grid is never hidden. Grid view just hides the chart that was laid over it, leaving the
    ''' grid visible underneath.
    ''' </summary>
    Private Sub btnGridView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGridView.Click
        btnChartView.Checked = False
        btnGridView.Checked = True
        Chart1.Visible = False
    End Sub

    ''' <summary>
    ''' The chart is placed exactly over the grid by copying its location and size, so the two share
    ''' the same area and only the chart's visibility decides which one is seen.
    ''' </summary>
    Private Sub btnChartView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChartView.Click
        btnGridView.Checked = False
        btnChartView.Checked = True
        With Chart1
            .Location = GridEX1.Location
            .Size = GridEX1.Size
            ' This is always True here, because the button's checked state was set just above.
            .Visible = btnChartView.Checked
        End With
    End Sub

    ''' <summary>
    ''' Toggles the Janus grid's group-by box, where columns can be dragged to group rows.
    ''' </summary>
    Private Sub btnGridEXGroupBoxVisible_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGridEXGroupBoxVisible.Click
        GridEX1.GroupByBoxVisible = Not GridEX1.GroupByBoxVisible
    End Sub

    ''' <summary>
    ''' Saving is left entirely to SaveData; there is no error handling at this level.
    ''' </summary>
    Private Sub btnSaveReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveReport.Click
        SaveData()
    End Sub

    ''' <summary>
    ''' Commits a basic (pick-from-list) filter for the field currently selected in the list named
    ''' by Current_BasicFilter_DataTabale_. The field's previous basic filter rows are replaced by
    ''' one row for each checked value.
    ''' </summary>
    Private Sub UcBI_BasicFiltering1_btnOK__Click() Handles UcBI_BasicFiltering1.btnOK__Click
        Try

            ' The enum value chooses which list and filter table receive the result. It must be
            ' set before the filtering control is opened, because this handler has no other way to
            ' know which list it serves.
            Select Case Current_BasicFilter_DataTabale_
                Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر
                    ' The filter type chosen in the filter-type combo is stored on the field row.
                    ' A later selection in cbo_dtColumns_Rows reads this value back to restore
                    ' that combo. With no field selected the index is -1, Rows(-1) throws, and
                    ' Msg.Err reports the error.
                    dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Rows.SelectedIndex
                    dtColumns_Rows.AcceptChanges()
                    Dim FieldName As String = GetStringValue(dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FieldName"), "")
                    ' Old values are deleted before the checked ones are added, so pressing OK
                    ' twice replaces the filter instead of doubling it. Checking nothing leaves
                    ' the field with no basic filter rows.
                    Delete_FiledFilters_From_dtColumns_Rows_BasicFilter(FieldName)
                    For i = 0 To UcBI_BasicFiltering1.GridEX1.RowCount - 1
                        ' The tick is the row's CheckState (the selector column), and a null
                        ' value cell is stored as an empty string. For example, checking 2 of 5
                        ' listed values adds exactly 2 rows for this FieldName.
                        Dim chkSelector__ As Boolean = (UcBI_BasicFiltering1.GridEX1.GetRow(i).CheckState = RowCheckState.Checked)
                        If chkSelector__ Then
                            Dim drNew As DataRow = dtColumns_Rows_BasicFilter.NewRow
                            Dim FilterValue__ As String = GetStringValue(UcBI_BasicFiltering1.GridEX1.GetRow(i).Cells("FilterValue").Value, "")
                            drNew.Item("FieldName") = FieldName
                            drNew.Item("FilterValue") = FilterValue__
                            dtColumns_Rows_BasicFilter.Rows.Add(drNew)
                        End If
                    Next
                    ' The new rows are committed so that they count as unchanged rows from now on,
                    ' like the rest of the table.
                    dtColumns_Rows_BasicFilter.AcceptChanges()

                ' Same replace-then-add sequence as the row case, working on the data-field list
                ' and its basic filter table.
                Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده
                    dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Data.SelectedIndex
                    dtColumns_Data.AcceptChanges()
                    Dim FieldName As String = GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FieldName"), "")
                    Delete_FiledFilters_From_dtColumns_Data_BasicFilter(FieldName)
                    For i = 0 To UcBI_BasicFiltering1.GridEX1.RowCount - 1
                        Dim chkSelector__ As Boolean = (UcBI_BasicFiltering1.GridEX1.GetRow(i).CheckState = RowCheckState.Checked)
                        If chkSelector__ Then
                            Dim drNew As DataRow = dtColumns_Data_BasicFilter.NewRow
                            Dim FilterValue__ As String = GetStringValue(UcBI_BasicFiltering1.GridEX1.GetRow(i).Cells("FilterValue").Value, "")
                            drNew.Item("FieldName") = FieldName
                            drNew.Item("FilterValue") = FilterValue__
                            dtColumns_Data_BasicFilter.Rows.Add(drNew)
                        End If
                    Next
                    dtColumns_Data_BasicFilter.AcceptChanges()

                ' Same replace-then-add sequence as the row case, working on the column-field list
                ' and its basic filter table.
                Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون
                    dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Columns.SelectedIndex
                    dtColumns_Columns.AcceptChanges()
                    Dim FieldName As String = GetStringValue(dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FieldName"), "")
                    Delete_FiledFilters_From_dtColumns_Columns_BasicFilter(FieldName)
                    For i = 0 To UcBI_BasicFiltering1.GridEX1.RowCount - 1
                        Dim chkSelector__ As Boolean = (UcBI_BasicFiltering1.GridEX1.GetRow(i).CheckState = RowCheckState.Checked)
                        If chkSelector__ Then
                            Dim drNew As DataRow = dtColumns_Columns_BasicFilter.NewRow
                            Dim FilterValue__ As String = GetStringValue(UcBI_BasicFiltering1.GridEX1.GetRow(i).Cells("FilterValue").Value, "")
                            drNew.Item("FieldName") = FieldName
                            drNew.Item("FilterValue") = FilterValue__
                            dtColumns_Columns_BasicFilter.Rows.Add(drNew)
                        End If
                    Next
                    dtColumns_Columns_BasicFilter.AcceptChanges()

                ' Same replace-then-add sequence as the row case, working on the filter-field list
                ' and its basic filter table.
                Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر
                    dtColumns_Filter.Rows(cbo_dtColumns_Filter.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Filter.SelectedIndex
                    dtColumns_Filter.AcceptChanges()
                    Dim FieldName As String = GetStringValue(dtColumns_Filter.Rows(cbo_dtColumns_Filter.SelectedIndex).Item("FieldName"), "")
                    Delete_FiledFilters_From_dtColumns_Filter_BasicFilter(FieldName)
                    For i = 0 To UcBI_BasicFiltering1.GridEX1.RowCount - 1
                        Dim chkSelector__ As Boolean = (UcBI_BasicFiltering1.GridEX1.GetRow(i).CheckState = RowCheckState.Checked)
                        If chkSelector__ Then
                            Dim drNew As DataRow = dtColumns_Filter_BasicFilter.NewRow
                            Dim FilterValue__ As String = GetStringValue(UcBI_BasicFiltering1.GridEX1.GetRow(i).Cells("FilterValue").Value, "")
                            drNew.Item("FieldName") = FieldName
                            drNew.Item("FilterValue") = FilterValue__
                            dtColumns_Filter_BasicFilter.Rows.Add(drNew)
                        End If
                    Next
                    dtColumns_Filter_BasicFilter.AcceptChanges()

            End Select
            ' The query is rebuilt once, after whichever table was changed. If a step above
            ' throws, this call is skipped and the query keeps its previous form.
            Create_Main_Select()
        Catch ex As Exception : Msg.Err(ex.Message, "خطا")
        End Try
        ' This line sits outside the Try block, so the filtering control is hidden even when
        ' saving the filter failed.
        UcBI_BasicFiltering1.Visible = False
    End Sub

    ''' <summary>
    ''' Cancel only hides the control; the stored filters and the query stay as they were.
    ''' </summary>
    Private Sub UcBI_BasicFiltering1_btnExit__Click() Handles UcBI_BasicFiltering1.btnExit__Click
        UcBI_BasicFiltering1.Visible = False
    End Sub

    ''' <summary>
    ''' Commits an advanced (condition-based) filter. Each field keeps at most one advanced filter
    ''' row, because the old rows for that FieldName are deleted before the single new row is added.
    ''' </summary>
    Private Sub UcBI_AdvancedFiltering1_btnOK__Click() Handles UcBI_AdvancedFiltering1.btnOK__Click
        Try
            ' As with the basic filter, Current_AdvancedFilter_DataTabale_ must already name the
            ' list whose selected field is being filtered.
            Select Case Current_AdvancedFilter_DataTabale_
                Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Rows.SelectedIndex
                    dtColumns_Rows.AcceptChanges()

                    Dim FieldName As String = GetStringValue(dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FieldName"), "")
                    Delete_FiledFilters_From_dtColumns_Rows_AdvancedFilter(FieldName)
                    Dim drNew As DataRow = dtColumns_Rows_AdvancedFilter.NewRow
                    ' The condition combo's SelectedIndex is cast straight to
                    ' AdvancedFilterConditionType, so the combo items must follow the enum's
                    ' declared order. For example, index 2 becomes whichever enum member has the
                    ' value 2.
                    Dim ConditionType__ As AdvancedFilterConditionType = UcBI_AdvancedFiltering1.cboConditionType.SelectedIndex
                    ' Both value boxes are stored as raw text, with no checks, even for conditions
                    ' that use only one value. Any checking or conversion is left to the code that
                    ' builds the query.
                    Dim FilterValue_1__ As String = UcBI_AdvancedFiltering1.txtFilterValue_1.Text
                    Dim FilterValue_2__ As String = UcBI_AdvancedFiltering1.txtFilterValue_2.Text
                    drNew.Item("FieldName") = FieldName
                    drNew.Item("ConditionType") = ConditionType__
                    drNew.Item("FilterValue1") = FilterValue_1__
                    drNew.Item("FilterValue2") = FilterValue_2__
                    ' ConditionType is stored as the enum value, so the column holds whatever type
                    ' that table declares for it.
                    dtColumns_Rows_AdvancedFilter.Rows.Add(drNew)
                    dtColumns_Rows_AdvancedFilter.AcceptChanges()

                ' Same single-row replace as the row case, working on the data-field list and its
                ' advanced filter table.
                Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Data.SelectedIndex
                    dtColumns_Data.AcceptChanges()

                    Dim FieldName As String = GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FieldName"), "")
                    Delete_FiledFilters_From_dtColumns_Data_AdvancedFilter(FieldName)
                    Dim drNew As DataRow = dtColumns_Data_AdvancedFilter.NewRow
                    Dim ConditionType__ As AdvancedFilterConditionType = UcBI_AdvancedFiltering1.cboConditionType.SelectedIndex
                    Dim FilterValue_1__ As String = UcBI_AdvancedFiltering1.txtFilterValue_1.Text
                    Dim FilterValue_2__ As String = UcBI_AdvancedFiltering1.txtFilterValue_2.Text
                    drNew.Item("FieldName") = FieldName
                    drNew.Item("ConditionType") = ConditionType__
                    drNew.Item("FilterValue1") = FilterValue_1__
                    drNew.Item("FilterValue2") = FilterValue_2__
                    dtColumns_Data_AdvancedFilter.Rows.Add(drNew)
                    dtColumns_Data_AdvancedFilter.AcceptChanges()

                ' Same single-row replace as the row case, working on the column-field list and
                ' its advanced filter table.
                Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                    dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Columns.SelectedIndex
                    dtColumns_Columns.AcceptChanges()

                    Dim FieldName As String = GetStringValue(dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FieldName"), "")
                    Delete_FiledFilters_From_dtColumns_Columns_AdvancedFilter(FieldName)
                    Dim drNew As DataRow = dtColumns_Columns_AdvancedFilter.NewRow
                    Dim ConditionType__ As AdvancedFilterConditionType = UcBI_AdvancedFiltering1.cboConditionType.SelectedIndex
                    Dim FilterValue_1__ As String = UcBI_AdvancedFiltering1.txtFilterValue_1.Text
                    Dim FilterValue_2__ As String = UcBI_AdvancedFiltering1.txtFilterValue_2.Text
                    drNew.Item("FieldName") = FieldName
                    drNew.Item("ConditionType") = ConditionType__
                    drNew.Item("FilterValue1") = FilterValue_1__
                    drNew.Item("FilterValue2") = FilterValue_2__
                    dtColumns_Columns_AdvancedFilter.Rows.Add(drNew)
                    dtColumns_Columns_AdvancedFilter.AcceptChanges()

                ' Same single-row replace as the row case, working on the filter-field list and
                ' its advanced filter table.
                Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر

                    dtColumns_Filter.Rows(cbo_dtColumns_Filter.SelectedIndex).Item("FilterTypeIndex") = cboFilter_dtColumns_Filter.SelectedIndex
                    dtColumns_Filter.AcceptChanges()

                    Dim FieldName As String = GetStringValue(dtColumns_Filter.Rows(cbo_dtColumns_Filter.SelectedIndex).Item("FieldName"), "")
                    Delete_FiledFilters_From_dtColumns_Filter_AdvancedFilter(FieldName)
                    Dim drNew As DataRow = dtColumns_Filter_AdvancedFilter.NewRow
                    Dim ConditionType__ As AdvancedFilterConditionType = UcBI_AdvancedFiltering1.cboConditionType.SelectedIndex
                    Dim FilterValue_1__ As String = UcBI_AdvancedFiltering1.txtFilterValue_1.Text
                    Dim FilterValue_2__ As String = UcBI_AdvancedFiltering1.txtFilterValue_2.Text
                    drNew.Item("FieldName") = FieldName
                    drNew.Item("ConditionType") = ConditionType__
                    drNew.Item("FilterValue1") = FilterValue_1__
                    drNew.Item("FilterValue2") = FilterValue_2__
                    dtColumns_Filter_AdvancedFilter.Rows.Add(drNew)
                    dtColumns_Filter_AdvancedFilter.AcceptChanges()
            End Select

            ' Rebuilt only when every step above succeeds. If one fails, the query is left as it
            ' was.
            Create_Main_Select()
        Catch ex As Exception : Msg.Err(ex.Message, "خطا")
        End Try
        ' Outside the Try block, so the advanced control always closes after OK, whether or not
        ' the save worked.
        UcBI_AdvancedFiltering1.Visible = False
    End Sub

    ''' <summary>
    ''' Closes the advanced control without touching any table.
    ''' </summary>
    Private Sub UcBI_AdvancedFiltering1_btnExit__Click() Handles UcBI_AdvancedFiltering1.btnExit__Click
        UcBI_AdvancedFiltering1.Visible = False
    End Sub

    ''' <summary>
    ''' Both filtering controls read cbo_dtColumns_Rows.SelectedIndex when OK is pressed. Hiding
    ''' them when the selection changes stops a filter opened for one field from being saved against
    ''' another.
    ''' </summary>
    Private Sub cbo_dtColumns_Rows_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbo_dtColumns_Rows.SelectedIndexChanged
        Try
            UcBI_BasicFiltering1.Visible = False
            UcBI_AdvancedFiltering1.Visible = False
            With dtColumns_Rows
                ' The selected field's stored FilterTypeIndex is restored into the filter-type
                ' combo, with 0 passed as the fallback for an empty value. When the selection is
                ' cleared, the index is -1, Rows(-1) throws, and the error is shown through
                ' Msg.Err.
                cboFilter_dtColumns_Rows.SelectedIndex = GetNumericValue(.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FilterTypeIndex"), 0)
            End With
        Catch ex As Exception : Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Same hide-and-restore steps as the row combo, for the column-field list.
    ''' </summary>
    Private Sub cbo_dtColumns_Columns_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbo_dtColumns_Columns.SelectedIndexChanged
        Try
            UcBI_BasicFiltering1.Visible = False
            UcBI_AdvancedFiltering1.Visible = False
            With dtColumns_Columns
                ' Restores the column field's FilterTypeIndex into its filter-type combo, with 0
                ' passed as the fallback for an empty value.
                cboFilter_dtColumns_Columns.SelectedIndex = GetNumericValue(.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FilterTypeIndex"), 0)
            End With
        Catch ex As Exception : Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the string in WhereCondition_. Nothing in this file reads it or adds it to the
    ''' main select.
    ''' </summary>
    Public Property WhereCondition() As String
        Get
            Return WhereCondition_
        End Get
        Set(ByVal value As String)
            WhereCondition_ = value
        End Set
    End Property

End Class
