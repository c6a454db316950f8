' Rebuilds a saved report definition, identified by RowID_, inside the form. The header record
' sets the report name, the active flag, grid or chart display and the split panel state. Field
' lists, basic filters and advanced filters are then read for each of four areas ("Rows",
' "Columns", "Filter", "Data") and copied into form-level DataTables, and each field list also
' refills its combo. Every block queries the database layer with ShowAll and the area name,
' replaces null cells with defaults, adds the rows and calls AcceptChanges. The tables are
' appended to and never cleared here, so a second call on the same form adds the same rows again.
Imports MyDataBase
Imports Janus.Windows.GridEX
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Partial Public Class FrmBI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs twelve independent query-and-copy blocks in a fixed order inside one Try. The first
    ''' exception jumps to the message box and skips every block after it, so a failure in the
    ''' header or field lists leaves the filter tables unloaded.
    ''' </summary>
    Public Sub LoadReport_From_DB()
        Try

            ' Select_By_RowID returns a table, and only its first row is read. When no row
            ' matches, the header controls keep their current values, but the field and filter
            ' blocks below still run for the same RowID_.
            Dim Obj As New BI_DbLayer.PrilaLia_Report
            Dim dt As DataTable = Obj.Select_By_RowID(Me.RowID_)

            If dt.Rows.Count > 0 Then
                ' GetStringValue and GetBooleanValue take a fallback as their second argument, so
                ' a null name shows as an empty string and a null IsActive leaves the box
                ' unchecked.
                Me.txtRowName.Text = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0).Item("RowName"), "")
                Me.chkIsActive.Checked = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(dt.Rows(0).Item("IsActive"), False)

                ' A null column falls back to "Grid". A stored value that is neither "Grid" nor
                ' "Chart" matches no branch, so the toggle buttons and the chart keep whatever
                ' state they had.
                Dim GridOrChartView As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt.Rows(0).Item("GridOrChartView"), "Grid")
                If GridOrChartView = "Grid" Then
                    Me.btnChartView.Checked = False
                    Me.btnGridView.Checked = True
                    ' Grid mode only hides the chart and does not change GridEX1's visibility.
                    Me.Chart1.Visible = False

                ElseIf GridOrChartView = "Chart" Then
                    Me.btnGridView.Checked = False
                    Me.btnChartView.Checked = True

                    With Chart1
                        ' The chart is moved onto the grid's exact location and size so that it
                        ' covers the same area. Its visibility comes from the button checked just
                        ' above, so in this branch it is always True.
                        .Location = GridEX1.Location
                        .Size = GridEX1.Size
                        .Visible = Me.btnChartView.Checked
                    End With
                End If

                ' A null value means the panel stays expanded. The button is checked while the
                ' panel is shown, as in the designer, so the toggle matches the layout.
                Dim SplitContainer1_Panel1Collapsed As Boolean = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(dt.Rows(0).Item("SplitContainer1_Panel1Collapsed"), False)
                Me.btnShowHideSplitContainer.Checked = Not SplitContainer1_Panel1Collapsed
                ' For example, a stored True leaves the toggle button unchecked and collapses
                ' Panel1, and a stored False or null checks the button and shows the panel.
                Me.SplitContainer1.Panel1Collapsed = SplitContainer1_Panel1Collapsed
            End If

            ' One PrilaLia_Fields.Select_All call is made for each area, and only the area string
            ' changes between the four calls. ShowAll passes the active-state option, so inactive
            ' fields are presumably loaded as well.
            Dim Obj_fields As New BI_DbLayer.PrilaLia_Fields
            Dim dt_fields As DataTable = Obj_fields.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Rows", "")

            Dim row_rows As DataRow
            Dim FieldName As String
            Dim FieldCaption As String
            Dim FieldDataType As String
            Dim FilterTypeIndex As Integer

            ' An empty result skips both the copy and the combo refill, so the Rows combo keeps
            ' whatever items it already held.
            If dt_fields.Rows.Count > 0 Then
                For i As Integer = 0 To dt_fields.Rows.Count - 1

                    FieldName = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields.Rows(i).Item("FieldName"), "")
                    FieldCaption = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields.Rows(i).Item("FieldCaption"), "")
                    FieldDataType = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields.Rows(i).Item("FieldDataType"), "")
                    ' A null FilterTypeIndex becomes 0, so it cannot be told apart from a field
                    ' whose stored index really is 0.
                    FilterTypeIndex = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_fields.Rows(i).Item("FilterTypeIndex"), 0)

                    ' NewRow takes dtColumns_Rows's schema, so that table must already have
                    ' FieldName, FieldCaption, FieldDataType and FilterTypeIndex columns. A
                    ' missing column throws and ends the whole method at the Catch.
                    row_rows = Me.dtColumns_Rows.NewRow
                    row_rows("FieldName") = FieldName
                    row_rows("FieldCaption") = FieldCaption
                    row_rows("FieldDataType") = FieldDataType
                    row_rows("FilterTypeIndex") = FilterTypeIndex

                    Me.dtColumns_Rows.Rows.Add(row_rows)
                Next

                ' AcceptChanges moves the rows just added from Added to Unchanged. Code that
                ' checks RowState or calls GetChanges then sees them as loaded data rather than
                ' new entries.
                Me.dtColumns_Rows.AcceptChanges()
                ' The combo is refilled only after the table holds every field of the area, so it
                ' reflects the complete list.
                Me.Fill_Combo_cbodtColumns_Rows()

            End If
            '****************   Load Columns
            Dim Obj_fields_Columns As New BI_DbLayer.PrilaLia_Fields
            ' The Columns area repeats the Rows block exactly but writes to dtColumns_Columns and
            ' refills its own combo.
            Dim dt_fields_Columns As DataTable = Obj_fields_Columns.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Columns", "")

            Dim row_Columns As DataRow
            Dim FieldName_Columns As String
            Dim FieldCaption_Columns As String
            Dim FieldDataType_Columns As String
            Dim FilterTypeIndex_Columns As Integer

            ' Here too an empty result leaves the Columns combo unrefreshed.
            If dt_fields_Columns.Rows.Count > 0 Then
                For i As Integer = 0 To dt_fields_Columns.Rows.Count - 1

                    FieldName_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Columns.Rows(i).Item("FieldName"), "")
                    FieldCaption_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Columns.Rows(i).Item("FieldCaption"), "")
                    FieldDataType_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Columns.Rows(i).Item("FieldDataType"), "")
                    FilterTypeIndex_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_fields_Columns.Rows(i).Item("FilterTypeIndex"), 0)

                    ' dtColumns_Columns needs the same four columns as dtColumns_Rows.
                    row_Columns = Me.dtColumns_Columns.NewRow
                    row_Columns("FieldName") = FieldName_Columns
                    row_Columns("FieldCaption") = FieldCaption_Columns
                    row_Columns("FieldDataType") = FieldDataType_Columns
                    row_Columns("FilterTypeIndex") = FilterTypeIndex_Columns

                    Me.dtColumns_Columns.Rows.Add(row_Columns)
                Next

                ' The rows are marked unchanged before the combo is refilled, as in the Rows
                ' block.
                Me.dtColumns_Columns.AcceptChanges()
                Me.Fill_Combo_cbodtColumns_Columns()

            End If

            '****************   Load Filters
            Dim Obj_fields_Filter As New BI_DbLayer.PrilaLia_Fields
            ' The area key passed here is "Filter" in singular form, the same spelling the basic
            ' and advanced filter queries use for this area.
            Dim dt_fields_Filter As DataTable = Obj_fields_Filter.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Filter", "")


            Dim row_Filter As DataRow
            Dim FieldName_Filter As String
            Dim FieldCaption_Filter As String
            Dim FieldDataType_Filter As String
            Dim FilterTypeIndex_Filter As Integer

            If dt_fields_Filter.Rows.Count > 0 Then
                For i As Integer = 0 To dt_fields_Filter.Rows.Count - 1

                    FieldName_Filter = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Filter.Rows(i).Item("FieldName"), "")
                    FieldCaption_Filter = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Filter.Rows(i).Item("FieldCaption"), "")
                    FieldDataType_Filter = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Filter.Rows(i).Item("FieldDataType"), "")
                    FilterTypeIndex_Filter = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_fields_Filter.Rows(i).Item("FilterTypeIndex"), 0)

                    ' dtColumns_Filter receives the same four field columns as the other areas.
                    row_Filter = Me.dtColumns_Filter.NewRow
                    row_Filter("FieldName") = FieldName_Filter
                    row_Filter("FieldCaption") = FieldCaption_Filter
                    row_Filter("FieldDataType") = FieldDataType_Filter
                    row_Filter("FilterTypeIndex") = FilterTypeIndex_Filter

                    Me.dtColumns_Filter.Rows.Add(row_Filter)
                Next

                ' The Filter combo is refilled only when at least one field came back.
                Me.dtColumns_Filter.AcceptChanges()
                Me.Fill_Combo_cbodtColumns_Filter()

            End If

            '****************   Load Data
            Dim Obj_fields_Data As New BI_DbLayer.PrilaLia_Fields
            ' The Data area reads one extra value per field, the aggregate function.
            Dim dt_fields_Data As DataTable = Obj_fields_Data.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Data", "")


            Dim row_Data As DataRow
            Dim FieldName_Data As String
            Dim FieldCaption_Data As String
            Dim FieldDataType_Data As String
            Dim FilterTypeIndex_Data As Integer

            If dt_fields_Data.Rows.Count > 0 Then
                For i As Integer = 0 To dt_fields_Data.Rows.Count - 1

                    FieldName_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Data.Rows(i).Item("FieldName"), "")
                    FieldCaption_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Data.Rows(i).Item("FieldCaption"), "")
                    FieldDataType_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Data.Rows(i).Item("FieldDataType"), "")
                    FilterTypeIndex_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_fields_Data.Rows(i).Item("FilterTypeIndex"), 0)
                    ' Data is the only area that reads AggregateFunction, so dtColumns_Data must
                    ' have that fifth column while the other field tables need only four. A null
                    ' value becomes an empty string.
                    Dim AggregateFunction_ As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_fields_Data.Rows(i).Item("AggregateFunction"), "")

                    row_Data = Me.dtColumns_Data.NewRow
                    row_Data("FieldName") = FieldName_Data
                    row_Data("FieldCaption") = FieldCaption_Data
                    row_Data("FieldDataType") = FieldDataType_Data
                    row_Data("FilterTypeIndex") = FilterTypeIndex_Data
                    ' The aggregate is stored as plain text exactly as it was read, with no check
                    ' against a list of allowed names.
                    row_Data("AggregateFunction") = AggregateFunction_

                    Me.dtColumns_Data.Rows.Add(row_Data)
                Next

                ' Accepting the changes before refilling the combo keeps the Data block in the
                ' same order as the other three areas.
                Me.dtColumns_Data.AcceptChanges()
                Me.Fill_Combo_cbodtColumns_Data()

            End If

            '******************************************************************************************************************
            '******************************************************************************************************************

            Dim Obj_BasicFilter_Rows As New BI_DbLayer.PrilaLia_BasicFilter
            ' Basic filter rows carry only FieldName and FilterValue for each area. No combo is
            ' refilled afterwards, so these tables hold data only.
            Dim dt_BasicFilter_Rows As DataTable = Obj_BasicFilter_Rows.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Rows", "")

            Dim BasicFilter_Rows As DataRow
            Dim FieldName_BasicFilter_Rows As String
            Dim FilterValue As String


            ' With no stored basic filters, dtColumns_Rows_BasicFilter keeps whatever rows it had
            ' before the call.
            If dt_BasicFilter_Rows.Rows.Count > 0 Then
                For i As Integer = 0 To dt_BasicFilter_Rows.Rows.Count - 1

                    FieldName_BasicFilter_Rows = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Rows.Rows(i).Item("FieldName"), "")
                    FilterValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Rows.Rows(i).Item("FilterValue"), "")

                    ' The row is built from dtColumns_Rows_BasicFilter's schema, which needs
                    ' FieldName and FilterValue columns.
                    BasicFilter_Rows = Me.dtColumns_Rows_BasicFilter.NewRow
                    BasicFilter_Rows("FieldName") = FieldName_BasicFilter_Rows
                    BasicFilter_Rows("FilterValue") = FilterValue

                    Me.dtColumns_Rows_BasicFilter.Rows.Add(BasicFilter_Rows)
                Next

                ' As with the field tables, the loaded filters become Unchanged rows.
                Me.dtColumns_Rows_BasicFilter.AcceptChanges()

            End If
            '****************   Load BasicFilter_Columns
            Dim Obj_BasicFilter_Columns As New BI_DbLayer.PrilaLia_BasicFilter
            ' The Columns basic filters use the same query and the same two-column copy, with
            ' FilterValue2 as the local name for the value.
            Dim dt_BasicFilter_Columns As DataTable = Obj_BasicFilter_Columns.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Columns", "")

            Dim BasicFilter_Columns As DataRow
            Dim FieldName_BasicFilter_Columns As String
            Dim FilterValue2 As String


            If dt_BasicFilter_Columns.Rows.Count > 0 Then
                For i As Integer = 0 To dt_BasicFilter_Columns.Rows.Count - 1

                    FieldName_BasicFilter_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Columns.Rows(i).Item("FieldName"), "")
                    FilterValue2 = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Columns.Rows(i).Item("FilterValue"), "")

                    BasicFilter_Columns = Me.dtColumns_Columns_BasicFilter.NewRow
                    BasicFilter_Columns("FieldName") = FieldName_BasicFilter_Columns
                    BasicFilter_Columns("FilterValue") = FilterValue2

                    Me.dtColumns_Columns_BasicFilter.Rows.Add(BasicFilter_Columns)
                Next

                ' The Columns basic filters are committed on their own, so a later failure in
                ' another block leaves this table accepted.
                Me.dtColumns_Columns_BasicFilter.AcceptChanges()

            End If
            '****************   Load BasicFilter_Filters
            Dim Obj_BasicFilter_Filters As New BI_DbLayer.PrilaLia_BasicFilter
            ' The "Filter" area key again matches the one used for the field list of that area.
            Dim dt_BasicFilter_Filters As DataTable = Obj_BasicFilter_Filters.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Filter", "")

            Dim BasicFilter_Filters As DataRow
            Dim FieldName_BasicFilter_Filters As String
            Dim FilterValue_Filters As String


            If dt_BasicFilter_Filters.Rows.Count > 0 Then
                For i As Integer = 0 To dt_BasicFilter_Filters.Rows.Count - 1

                    FieldName_BasicFilter_Filters = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Filters.Rows(i).Item("FieldName"), "")
                    FilterValue_Filters = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Filters.Rows(i).Item("FilterValue"), "")

                    BasicFilter_Filters = Me.dtColumns_Filter_BasicFilter.NewRow
                    BasicFilter_Filters("FieldName") = FieldName_BasicFilter_Filters
                    BasicFilter_Filters("FilterValue") = FilterValue_Filters

                    Me.dtColumns_Filter_BasicFilter.Rows.Add(BasicFilter_Filters)
                Next

                ' After this call the Filter area's basic filters count as original, unmodified
                ' rows.
                Me.dtColumns_Filter_BasicFilter.AcceptChanges()

            End If

            '****************   Load BasicFilter_Data
            Dim Obj_BasicFilter_Data As New BI_DbLayer.PrilaLia_BasicFilter
            ' This is the last basic filter block. It fills dtColumns_Data_BasicFilter with the
            ' same two columns.
            Dim dt_BasicFilter_Data As DataTable = Obj_BasicFilter_Data.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Data", "")

            Dim BasicFilter_Data As DataRow
            Dim FieldName_BasicFilter_Data As String
            Dim FilterValue_Data As String

            If dt_BasicFilter_Data.Rows.Count > 0 Then
                For i As Integer = 0 To dt_BasicFilter_Data.Rows.Count - 1

                    FieldName_BasicFilter_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Data.Rows(i).Item("FieldName"), "")
                    FilterValue_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_BasicFilter_Data.Rows(i).Item("FilterValue"), "")

                    BasicFilter_Data = Me.dtColumns_Data_BasicFilter.NewRow
                    BasicFilter_Data("FieldName") = FieldName_BasicFilter_Data
                    BasicFilter_Data("FilterValue") = FilterValue_Data

                    Me.dtColumns_Data_BasicFilter.Rows.Add(BasicFilter_Data)
                Next

                ' This completes the basic filter tables for all four areas.
                Me.dtColumns_Data_BasicFilter.AcceptChanges()

            End If

            '******************************************************************************************************************
            '******************************************************************************************************************

            Dim Obj_AdvancedFilter_Rows As New BI_DbLayer.PrilaLia_AdvancedFilter
            ' Advanced filters add a ConditionType and two values to each field. The four blocks
            ' that follow differ only in the area string and the target table.
            Dim dt_AdvancedFilter_Rows As DataTable = Obj_AdvancedFilter_Rows.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Rows", "")

            Dim AdvancedFilter_Rows As DataRow
            Dim FieldName_AdvancedFilter_Rows As String
            Dim FilterValue1_Rows As String
            Dim FilterValue2_Rows As String
            Dim ConditionType_Rows As Integer

            If dt_AdvancedFilter_Rows.Rows.Count > 0 Then
                For i As Integer = 0 To dt_AdvancedFilter_Rows.Rows.Count - 1

                    FieldName_AdvancedFilter_Rows = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Rows.Rows(i).Item("FieldName"), "")
                    ' A null ConditionType becomes -1, which lies outside the 0 to 6 range of
                    ' AdvancedFilterConditionType. For example, a stored null gives ConditionType
                    ' = -1, which matches no member of that enum, while a stored 4 maps to the
                    ' member with value 4.
                    ConditionType_Rows = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_AdvancedFilter_Rows.Rows(i).Item("ConditionType"), -1)
                    FilterValue1_Rows = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Rows.Rows(i).Item("FilterValue1"), "")
                    ' FilterValue2 is read for every condition type, and null turns into an empty
                    ' string.
                    FilterValue2_Rows = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Rows.Rows(i).Item("FilterValue2"), "")

                    ' dtColumns_Rows_AdvancedFilter must have FieldName, ConditionType,
                    ' FilterValue1 and FilterValue2 columns for these assignments to succeed.
                    AdvancedFilter_Rows = Me.dtColumns_Rows_AdvancedFilter.NewRow
                    AdvancedFilter_Rows("FieldName") = FieldName_AdvancedFilter_Rows
                    AdvancedFilter_Rows("ConditionType") = ConditionType_Rows
                    AdvancedFilter_Rows("FilterValue1") = FilterValue1_Rows
                    AdvancedFilter_Rows("FilterValue2") = FilterValue2_Rows

                    Me.dtColumns_Rows_AdvancedFilter.Rows.Add(AdvancedFilter_Rows)
                Next

                ' The loaded advanced filters are committed as Unchanged rows, like every other
                ' table in this method.
                Me.dtColumns_Rows_AdvancedFilter.AcceptChanges()

            End If
            '****************   Load AdvancedFilter_Columns
            Dim Obj_AdvancedFilter_Columns As New BI_DbLayer.PrilaLia_AdvancedFilter
            ' The Columns advanced filters apply the same -1 default for a missing condition.
            Dim dt_AdvancedFilter_Columns As DataTable = Obj_AdvancedFilter_Columns.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Columns", "")

            Dim AdvancedFilter_Columns As DataRow
            Dim FieldName_AdvancedFilter_Columns As String
            Dim FilterValue1_Columns As String
            Dim FilterValue2_Columns As String
            Dim ConditionType_Columns As Integer


            If dt_AdvancedFilter_Columns.Rows.Count > 0 Then
                For i As Integer = 0 To dt_AdvancedFilter_Columns.Rows.Count - 1

                    FieldName_AdvancedFilter_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Columns.Rows(i).Item("FieldName"), "")
                    ConditionType_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_AdvancedFilter_Columns.Rows(i).Item("ConditionType"), -1)
                    FilterValue1_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Columns.Rows(i).Item("FilterValue1"), "")
                    FilterValue2_Columns = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Columns.Rows(i).Item("FilterValue2"), "")

                    AdvancedFilter_Columns = Me.dtColumns_Columns_AdvancedFilter.NewRow
                    AdvancedFilter_Columns("FieldName") = FieldName_AdvancedFilter_Columns
                    AdvancedFilter_Columns("ConditionType") = ConditionType_Columns
                    AdvancedFilter_Columns("FilterValue1") = FilterValue1_Columns
                    AdvancedFilter_Columns("FilterValue2") = FilterValue2_Columns

                    Me.dtColumns_Columns_AdvancedFilter.Rows.Add(AdvancedFilter_Columns)
                Next

                ' This commit covers only the Columns advanced filter table.
                Me.dtColumns_Columns_AdvancedFilter.AcceptChanges()

            End If
            '****************   Load AdvancedFilter_Filters
            Dim Obj_AdvancedFilter_Filters As New BI_DbLayer.PrilaLia_AdvancedFilter
            ' The Filter area's advanced filters come from the same query with the "Filter" key.
            Dim dt_AdvancedFilter_Filters As DataTable = Obj_AdvancedFilter_Filters.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Filter", "")

            Dim AdvancedFilter_Filters As DataRow
            Dim FieldName_AdvancedFilter_Filters As String
            Dim FilterValue1_Filters As String
            Dim FilterValue2_Filters As String
            Dim ConditionType_Filters As Integer


            If dt_AdvancedFilter_Filters.Rows.Count > 0 Then
                For i As Integer = 0 To dt_AdvancedFilter_Filters.Rows.Count - 1

                    FieldName_AdvancedFilter_Filters = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Filters.Rows(i).Item("FieldName"), "")
                    ' Here too a null condition becomes -1, outside the enum's defined values.
                    ConditionType_Filters = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_AdvancedFilter_Filters.Rows(i).Item("ConditionType"), -1)
                    FilterValue1_Filters = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Filters.Rows(i).Item("FilterValue1"), "")
                    FilterValue2_Filters = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Filters.Rows(i).Item("FilterValue2"), "")

                    AdvancedFilter_Filters = Me.dtColumns_Filter_AdvancedFilter.NewRow
                    AdvancedFilter_Filters("FieldName") = FieldName_AdvancedFilter_Filters
                    AdvancedFilter_Filters("ConditionType") = ConditionType_Filters
                    AdvancedFilter_Filters("FilterValue1") = FilterValue1_Filters
                    AdvancedFilter_Filters("FilterValue2") = FilterValue2_Filters
                    Me.dtColumns_Filter_AdvancedFilter.Rows.Add(AdvancedFilter_Filters)
                Next

                ' After this call every row in dtColumns_Filter_AdvancedFilter counts as
                ' unchanged.
                Me.dtColumns_Filter_AdvancedFilter.AcceptChanges()

            End If

            '****************   Load AdvancedFilter_Data
            Dim Obj_AdvancedFilter_Data As New BI_DbLayer.PrilaLia_AdvancedFilter
            ' This last block fills dtColumns_Data_AdvancedFilter, and no further step follows it
            ' before the method ends.
            Dim dt_AdvancedFilter_Data As DataTable = Obj_AdvancedFilter_Data.Select_All(Enums.IsActive.ShowAll, Me.RowID_, "Data", "")

            Dim AdvancedFilter_Data As DataRow
            Dim FieldName_AdvancedFilter_Data As String
            Dim FilterValue1_Data As String
            Dim FilterValue2_Data As String
            Dim ConditionType_Data As Integer

            If dt_AdvancedFilter_Data.Rows.Count > 0 Then
                For i As Integer = 0 To dt_AdvancedFilter_Data.Rows.Count - 1

                    FieldName_AdvancedFilter_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Data.Rows(i).Item("FieldName"), "")
                    ' The same -1 fallback applies to the Data area's conditions.
                    ConditionType_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_AdvancedFilter_Data.Rows(i).Item("ConditionType"), -1)
                    FilterValue1_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Data.Rows(i).Item("FilterValue1"), "")
                    FilterValue2_Data = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(dt_AdvancedFilter_Data.Rows(i).Item("FilterValue2"), "")

                    AdvancedFilter_Data = Me.dtColumns_Data_AdvancedFilter.NewRow
                    AdvancedFilter_Data("FieldName") = FieldName_AdvancedFilter_Data
                    AdvancedFilter_Data("ConditionType") = ConditionType_Data
                    AdvancedFilter_Data("FilterValue1") = FilterValue1_Data
                    AdvancedFilter_Data("FilterValue2") = FilterValue2_Data
                    Me.dtColumns_Data_AdvancedFilter.Rows.Add(AdvancedFilter_Data)
                Next

                ' This is the final AcceptChanges, so every table filled without an error now
                ' holds only Unchanged rows.
                Me.dtColumns_Data_AdvancedFilter.AcceptChanges()

            End If
            '******************************************************************************************************************
            '******************************************************************************************************************
        Catch ex As Exception
            ' The exception message is shown with the given title, and no rethrow follows. Rows
            ' added by the failing block before the error stay in their table in the Added state,
            ' because that block's AcceptChanges was never reached.
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
#Region "Load and Save Settings"
    ''' <summary>
    ''' Numbers the four area tables for basic filters from 1 to 4.
    ''' </summary>
    Enum Current_BasicFilter_DataTabale
        دیتاتیبل_فیلدهای_سطر = 1
        دیتاتیبل_فیلدهای_داده = 2
        دیتاتیبل_فیلدهای_ستون = 3
        دیتاتیبل_فیلدهای_فیلتر = 4
    End Enum

    ''' <summary>
    ''' Uses the same member names and values as the basic filter enum, so converting a value from
    ''' one to the other keeps the same member name.
    ''' </summary>
    Enum Current_AdvancedFilter_DataTabale
        دیتاتیبل_فیلدهای_سطر = 1
        دیتاتیبل_فیلدهای_داده = 2
        دیتاتیبل_فیلدهای_ستون = 3
        دیتاتیبل_فیلدهای_فیلتر = 4
    End Enum

    ''' <summary>
    ''' Gives the integer codes 0 to 6 stored in the ConditionType column that LoadReport_From_DB
    ''' reads back. The -1 used there for a null condition has no member here.
    ''' </summary>
    Enum AdvancedFilterConditionType
        شامل = 0
        شباهت_از_ابتدا = 1
        برابر = 2
        مخالف = 3
        بین = 4
        بزرگتر_از = 5
        کوچکتر_از = 6
    End Enum

    Private Sub LoadSettings()
        Try

        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub SaveSettings()
        Try

        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub
#End Region

    Private Sub SetUserAccess()
        Try

        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub

End Class
