' Builds the report's result grid and chart from the in-memory result table dtBI, and saves the
' report definition to the database. Create_Grid_Structure_And_FillGrid and Fill_Chart read the
' same field-layout tables: dtColumns_Rows, dtColumns_Columns and dtColumns_Data. Fill_Chart hands
' off to the grid view whenever column-axis fields exist. SaveData validates the name first. For a
' new report it then runs INSERT_ and UPDATE_ in that order, because INSERT_ sets RowID_ and
' FormMode_, and UPDATE_ needs both to write the fields and filters. Each database method opens
' its own connection and transaction and commits only when every step succeeds.
Imports DevComponents.DotNetBar
Imports Janus.Windows.GridEX
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Msg
Imports PrilaLia.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation

Partial Public Class FrmBI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the columns, data binding and toolbar setup all finish without an
    ''' exception; any exception is reported in a message box and False is returned.
    ''' </summary>
    Private Function Create_Grid_Structure_And_FillGrid() As Boolean
        Create_Grid_Structure_And_FillGrid = False
        Try

            ' Clearing first lets the method be called again after the layout changes, so columns
            ' from an earlier result are not kept.
            GridEX1.CurrentTable.Columns.Clear()

            Dim cols As Integer
            Dim col As Janus.Windows.GridEX.GridEXColumn

            ' The ellipsis button column is always added first, so it sits to the left of every
            ' data column.
            col = New Janus.Windows.GridEX.GridEXColumn
            With col
                .Key = "btnViewDetail"
                .Caption = ""
                .BoundMode = Janus.Windows.GridEX.ColumnBoundMode.Bound
                .ButtonStyle = Janus.Windows.GridEX.ButtonStyle.EllipsisButton
                .ButtonDisplayMode = Janus.Windows.GridEX.CellButtonDisplayMode.MouseOver
                .ButtonText = "..."
                .Width = 23
                .AllowDrag = False
                .AllowRemove = Janus.Windows.GridEX.InheritableBoolean.False
                .AllowSort = False
                .AllowSize = False

            End With
            GridEX1.CurrentTable.Columns.Add(col)

            ' One header line per column-axis field plus one for the captions; for example, two
            ' column-axis fields give three header lines, and none gives one.
            GridEX1.RootTable.HeaderLines = 1
            If dtColumns_Columns.Rows.Count > 0 Then
                GridEX1.RootTable.HeaderLines = dtColumns_Columns.Rows.Count + 1
            End If

            Dim DataType As String
            Dim ColName As String
            For cols = 0 To dtBI.Columns.Count - 1

                col = New Janus.Windows.GridEX.GridEXColumn

                With col

                    ' The grid key is the trimmed column name with spaces turned into underscores,
                    ' for example "Total Amount " becomes "Total_Amount". DataMember keeps the
                    ' untouched name so binding still finds the DataTable column.
                    ColName = dtBI.Columns(cols).ColumnName.Trim
                    ColName = WelmeviaValidation.Validating.GetStringValue(ColName.Replace(" ", "_"), "")
                    .Key = ColName
                    .Caption = dtBI.Columns(cols).Caption
                    .DataMember = dtBI.Columns(cols).ColumnName
                    .Visible = True

                    DataType = dtBI.Columns(cols).DataType.ToString
                    ' Only Int64, Decimal, Double, Int32, Byte and Single columns get whole-number
                    ' formatting, a summed total row and a fixed width of 160. Any other type
                    ' keeps the grid defaults and gets no total.
                    If DataType.ToUpper = "System.Int64".ToUpper Or DataType.ToUpper = "System.Decimal".ToUpper Or DataType.ToUpper = "System.Double".ToUpper Or DataType.ToUpper = "System.Int32".ToUpper Or DataType.ToUpper = "System.Byte".ToUpper Or DataType.ToUpper = "System.Single".ToUpper Then
                        .FormatString = "N0"
                        .AggregateFunction = Janus.Windows.GridEX.AggregateFunction.Sum
                        .TotalFormatString = "N0"
                        .Width = 160
                    End If

                End With
                GridEX1.CurrentTable.Columns.Add(col)

            Next

            ' The data source is set after every column exists, so each bound column finds its
            ' DataMember when the grid binds.
            GridEX1.DataSource = dtBI

            ' The toolbar properties must be set before UserControl_Load runs, because the load
            ' step runs after them and they give it its settings.
            With UcGridToolBar1
                .UniqName = UcGridToolBar1_UniqName
                .UniqNameReport = UcGridToolBar1_UniqNameReport
                .ConnectionString = CnString
                .OwenerForm = Me
            End With
            UcGridToolBar1.UserControl_Load()
            UcGridToolBar1.Enabled = True
            UcGridToolBar1.DataTableFastReport = dtBI
            UcGridToolBar1.DataTableChart = dtBI

            ' Reached only when no step above threw, so a False result always means an exception
            ' was already shown.
            Create_Grid_Structure_And_FillGrid = True

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Function

    ''' <summary>
    ''' Draws one chart series per data field, with the last row-axis field on the X axis. It only
    ''' runs for a rows-by-data layout; if column-axis fields exist it switches to the grid instead.
    ''' </summary>
    Private Sub Fill_Chart()

        ' Series are cleared before the early exits, so an incomplete layout leaves an empty chart
        ' rather than stale series.
        Chart1.Series.Clear()

        If dtBI.Columns.Count = 0 Then
            Exit Sub
        End If

        If dtColumns_Rows.Rows.Count = 0 Then
            Exit Sub
        End If

        If dtColumns_Data.Rows.Count = 0 Then
            Exit Sub
        End If

        ' A column-axis field adds a second category dimension, which this chart does not draw.
        ' The method therefore fires the grid button's handler and stops.
        If dtColumns_Columns.Rows.Count > 0 Then
            btnGridView_Click(btnGridView, New System.EventArgs())
            Exit Sub
        End If

        Try

            Dim Str_AggregateFunction As String = ""
            Dim series_AggregateFunction As String
            Dim Series_ValueMembersY As String
            Dim Series_FieldCaption As String
            ' Series are named series_0, series_1 and so on, in the order of the rows in
            ' dtColumns_Data.
            For series As Integer = 0 To dtColumns_Data.Rows.Count - 1

                Dim series_ As New Dundas.Charting.WinControl.Series
                series_.Name = "series_" & (series)

                Series_FieldCaption = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(series).Item("FieldCaption"), "")
                series_AggregateFunction = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(series).Item("AggregateFunction"), "")
                ' The SUM label is the fallback, so an empty or unrecognised aggregate name is
                ' labelled as a sum.
                Str_AggregateFunction = "جمع"
                Select Case series_AggregateFunction
                    Case "SUM"
                        Str_AggregateFunction = "جمع"
                    Case "COUNT"
                        Str_AggregateFunction = "تعداد"
                    Case "AVG"
                        Str_AggregateFunction = "میانگین"
                    Case "MAX"
                        Str_AggregateFunction = "بزرگترین مقدار"
                    Case "MIN"
                        Str_AggregateFunction = "کوچکترین مقدار"
                End Select
                ' The Y member is the aggregate label plus a space plus the field caption. dtBI
                ' must have a column with exactly that name, and the same string becomes the
                ' legend text.
                Series_ValueMembersY = Str_AggregateFunction & " " & Series_FieldCaption
                series_.LegendText = Series_ValueMembersY

                ' The same data source is assigned on every pass; binding only happens once, at
                ' DataBind after the loop.
                Chart1.DataSource = dtBI

                With series_
                    ' Only the last row-axis field is used for X; with rows Year then Month, the X
                    ' values come from the Month caption column.
                    .ValueMemberX = CStr(dtColumns_Rows.Rows(dtColumns_Rows.Rows.Count - 1).Item("FieldCaption"))
                    .ValueMembersY = Series_ValueMembersY
                    .ShowLabelAsValue = True
                    .Font = New System.Drawing.Font("tahoma", 8, FontStyle.Regular)
                    .LabelFormat = "#,##0"
                    .SmartLabels.Enabled = True
                End With

                Chart1.Series.Add(series_)

            Next

            With Chart1
                ' Binds all series added above in one call.
                .DataBind()

                .ChartAreas("Default").AxisX.Margin = False
                ' An interval of 1 labels every category. The labels are then rotated to vertical
                ' so long captions fit.
                .ChartAreas("Default").AxisX.Interval = 1

                .ChartAreas("Default").AxisX.MajorGrid.Enabled = False

                .ChartAreas("Default").AxisX.LabelStyle.Font = New System.Drawing.Font("tahoma", 8, FontStyle.Regular)
                .ChartAreas("Default").AxisX.LabelStyle.FontAngle = -90
                .ChartAreas("Default").AxisY.LabelStyle.Format = "#,##0"
                .ChartAreas("Default").AxisY.LabelStyle.Font = New System.Drawing.Font("tahoma", 8, FontStyle.Regular)

                ' A legend is only shown when there are at least two series to tell apart.
                If .Series.Count <= 1 Then
                    .Legends("Default").Enabled = False
                Else
                    .Legends("Default").Enabled = True
                End If

            End With

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

    End Sub

    ''' <summary>
    ''' Rejects an empty name (after trimming) and a name that fails the uniqueness check. In both
    ''' cases it shows a message and puts the focus back on the name box.
    ''' </summary>
    Private Function Validating_SaveReport() As Boolean

        Dim BI_DbLayer_PrilaLia_Report As New BI_DbLayer.PrilaLia_Report()

        If txtRowName.Text.Trim.Length = 0 Then
            Msg.Err("نام گزارش را وارد کنید", "خطا")
            txtRowName.Focus()
            Return False
        End If
        ' Uniqueness is checked against PrilaLia_UniqName and RowID_ together with the trimmed
        ' name.
        If BI_DbLayer_PrilaLia_Report.IsUnique_RowName(txtRowName.Text.Trim, PrilaLia_UniqName, RowID_) = False Then
            Msg.Err("نام گزارش تکراری می باشد", "خطا")
            txtRowName.Focus()
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Nothing is written unless validation passes. Both modes refresh the report list on the
    ''' parent form after a successful save.
    ''' </summary>
    Friend Sub SaveData()
        If Validating_SaveReport() = False Then
            Exit Sub
        End If
        ' In NewMode, INSERT_ only creates the report row; it then sets RowID_ and switches
        ' FormMode_ to EditMode, so the following UPDATE_ writes the layout and filters under the
        ' new id. If UPDATE_ then fails, the inserted row stays committed and the form is already
        ' in EditMode, so the next save takes the EditMode path.
        Select Case FormMode_
            Case Enums.FrmNewEditModes.NewMode
                If INSERT_() = False Then Exit Sub
                If UPDATE_() = False Then Exit Sub
                ' The window title takes the report name only when a new report is saved.
                Me.Text = txtRowName.Text
                MdiParentForm_.Fill_Grid_PrilaLia_Report()
                Msg.Info("گزارش با موفقیت ذخیره شد", "توجه")
            Case Enums.FrmNewEditModes.EditMode
                If UPDATE_() = False Then Exit Sub
                MdiParentForm_.Fill_Grid_PrilaLia_Report()
                Msg.Info("گزارش با موفقیت ذخیره شد", "توجه")
        End Select

    End Sub

    ''' <summary>
    ''' Inserts the report header row in its own transaction, then records the new row id in RowID_
    ''' and moves the form to EditMode. Returns False and shows LastErrorDesc_ on any failure.
    ''' </summary>
    Private Function INSERT_() As Boolean
        Dim res As Boolean = False
        PublicVariables.LastErrorDesc_ = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Try
            Cn.Open()
            Dim Trans As SqlClient.SqlTransaction = Cn.BeginTransaction
            Dim BI_DbLayer_PrilaLia_Report As New BI_DbLayer.PrilaLia_Report(Trans, Cn)

            ' The view mode is stored as the text "Chart" when the chart button is checked and
            ' "Grid" otherwise; the collapsed state of the split container's first panel is stored
            ' with it.
            Dim ViewMode_ As String = "Grid"
            If btnChartView.Checked Then ViewMode_ = "Chart"
            Dim IsCollapsed_ As Boolean = SplitContainer1.Panel1Collapsed
            ' A fresh identifier is written with the row so the new row can be found again by it
            ' on the next line.
            Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString

            If BI_DbLayer_PrilaLia_Report.Insert_(PrilaLia_UniqName, txtRowName.Text.Trim, ViewMode_, IsCollapsed_, "", UniqueIdentifierValue) = False Then
                GoTo FinalLine
            End If
            ' The id is looked up before the commit, and it is only copied into RowID_ after the
            ' commit succeeds.
            Dim NewRowID_ As Long = SharedSQL.Functions.Get_RowID_By_UniqueIdentifierValue("PrilaLia_Report", UniqueIdentifierValue)
            Trans.Commit()
            res = True
            FormMode_ = Enums.FrmNewEditModes.EditMode
            RowID_ = NewRowID_

        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
' Reached from both success and failure. When the jump skips the commit, closing the connection
' rolls back the open transaction, so nothing is written.
FinalLine:
        ' LastErrorDesc_ was cleared at the start, so the error shown is either this call's
        ' exception text or whatever was set during this call.
        If Cn.State = ConnectionState.Open Then Cn.Close()
        If res = False Then
            Msg.Err(PublicVariables.LastErrorDesc_, "خطا")
        End If
        Return res
    End Function

    ''' <summary>
    ''' Rewrites the whole report definition in one transaction. It updates the header row, deletes
    ''' every field, basic-filter and advanced-filter row for RowID_, and then re-inserts them from
    ''' the in-memory tables.
    ''' </summary>
    Private Function UPDATE_() As Boolean
        Dim res As Boolean = False
        PublicVariables.LastErrorDesc_ = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Try
            Cn.Open()
            Dim Trans As SqlClient.SqlTransaction = Cn.BeginTransaction
            Dim PrilaLia_Report As New BI_DbLayer.PrilaLia_Report(Trans, Cn)
            Dim PrilaLia_Fields As New BI_DbLayer.PrilaLia_Fields(Trans, Cn)
            Dim PrilaLia_BasicFilter As New BI_DbLayer.PrilaLia_BasicFilter(Trans, Cn)
            Dim PrilaLia_AdvancedFilter As New BI_DbLayer.PrilaLia_AdvancedFilter(Trans, Cn)

            ' Same view-mode and collapsed-panel values as INSERT_, so both paths store the state
            ' the same way.
            Dim ViewMode_ As String = "Grid"
            If btnChartView.Checked Then ViewMode_ = "Chart"
            Dim IsCollapsed_ As Boolean = SplitContainer1.Panel1Collapsed

            ' The header update also stores the active checkbox, which the insert does not write.
            If PrilaLia_Report.Update_(RowID_, txtRowName.Text.Trim, ViewMode_, IsCollapsed_, "", chkIsActive.Checked) = False Then
                GoTo FinalLine
            End If
            ' Deleting before re-inserting means the saved layout always matches the current
            ' tables exactly; a field removed in the form simply is not inserted again.
            If PrilaLia_Fields.Delete_By_PrilaLia_Report_ID(RowID_) = False Then
                GoTo FinalLine
            End If
            If PrilaLia_BasicFilter.Delete_By_PrilaLia_Report_ID(RowID_) = False Then
                GoTo FinalLine
            End If
            If PrilaLia_AdvancedFilter.Delete_By_PrilaLia_Report_ID(RowID_) = False Then
                GoTo FinalLine
            End If

            '------Rows
            Dim FieldName_ As String
            Dim FieldCaption_ As String
            Dim FieldDataType_ As String
            Dim FilterTypeIndex_ As Integer
            ' Each layout area is saved with its own area name: "Rows", "Columns", "Filter" or
            ' "Data". All four loops read the same four columns from their table.
            For iRow As Integer = 0 To dtColumns_Rows.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(iRow).Item("FieldName"), "")
                FieldCaption_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(iRow).Item("FieldCaption"), "")
                FieldDataType_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(iRow).Item("FieldDataType"), "")
                ' A missing or non-numeric filter type index is saved as 0.
                FilterTypeIndex_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Rows.Rows(iRow).Item("FilterTypeIndex"), 0)
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_Fields.Insert_(RowID_, "Rows", FieldName_, FieldCaption_, FieldDataType_, FilterTypeIndex_, "", "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Columns
            For iRow As Integer = 0 To dtColumns_Columns.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns.Rows(iRow).Item("FieldName"), "")
                FieldCaption_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns.Rows(iRow).Item("FieldCaption"), "")
                FieldDataType_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns.Rows(iRow).Item("FieldDataType"), "")
                FilterTypeIndex_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Columns.Rows(iRow).Item("FilterTypeIndex"), 0)
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_Fields.Insert_(RowID_, "Columns", FieldName_, FieldCaption_, FieldDataType_, FilterTypeIndex_, "", "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Filter
            For iRow As Integer = 0 To dtColumns_Filter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter.Rows(iRow).Item("FieldName"), "")
                FieldCaption_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter.Rows(iRow).Item("FieldCaption"), "")
                FieldDataType_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter.Rows(iRow).Item("FieldDataType"), "")
                FilterTypeIndex_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Filter.Rows(iRow).Item("FilterTypeIndex"), 0)
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_Fields.Insert_(RowID_, "Filter", FieldName_, FieldCaption_, FieldDataType_, FilterTypeIndex_, "", "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Data

            Dim AggregateFunction_ As String
            ' Only the data fields carry an aggregate function; the other areas pass an empty
            ' string for it.
            For iRow As Integer = 0 To dtColumns_Data.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(iRow).Item("FieldName"), "")
                FieldCaption_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(iRow).Item("FieldCaption"), "")
                FieldDataType_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(iRow).Item("FieldDataType"), "")
                FilterTypeIndex_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Data.Rows(iRow).Item("FilterTypeIndex"), 0)
                AggregateFunction_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(iRow).Item("AggregateFunction"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_Fields.Insert_(RowID_, "Data", FieldName_, FieldCaption_, FieldDataType_, FilterTypeIndex_, AggregateFunction_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next

            ' Basic filters store one value per field, tagged with the same area names as the
            ' fields.
            Dim FilterValue_ As String
            '------BasicFilter
            '------Rows_BasicFilter
            For iRow As Integer = 0 To dtColumns_Rows_BasicFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows_BasicFilter.Rows(iRow).Item("FieldName"), "")
                FilterValue_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows_BasicFilter.Rows(iRow).Item("FilterValue"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_BasicFilter.Insert_(RowID_, "Rows", FieldName_, FilterValue_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Columns_BasicFilter
            For iRow As Integer = 0 To dtColumns_Columns_BasicFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns_BasicFilter.Rows(iRow).Item("FieldName"), "")
                FilterValue_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns_BasicFilter.Rows(iRow).Item("FilterValue"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_BasicFilter.Insert_(RowID_, "Columns", FieldName_, FilterValue_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Filter_BasicFilter
            For iRow As Integer = 0 To dtColumns_Filter_BasicFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter_BasicFilter.Rows(iRow).Item("FieldName"), "")
                FilterValue_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter_BasicFilter.Rows(iRow).Item("FilterValue"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_BasicFilter.Insert_(RowID_, "Filter", FieldName_, FilterValue_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Data_BasicFilter
            For iRow As Integer = 0 To dtColumns_Data_BasicFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data_BasicFilter.Rows(iRow).Item("FieldName"), "")
                FilterValue_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data_BasicFilter.Rows(iRow).Item("FilterValue"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_BasicFilter.Insert_(RowID_, "Data", FieldName_, FilterValue_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next

            ' Advanced filters store a condition type and up to two values per field.
            Dim ConditionType_ As Integer
            Dim FilterValue1_ As String
            Dim FilterValue2_ As String
            '------AdvancedFilter
            '------Rows_AdvancedFilter
            For iRow As Integer = 0 To dtColumns_Rows_AdvancedFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows_AdvancedFilter.Rows(iRow).Item("FieldName"), "")
                ' A missing or non-numeric condition type is saved as -1.
                ConditionType_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Rows_AdvancedFilter.Rows(iRow).Item("ConditionType"), -1)
                FilterValue1_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows_AdvancedFilter.Rows(iRow).Item("FilterValue1"), "")
                FilterValue2_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows_AdvancedFilter.Rows(iRow).Item("FilterValue2"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_AdvancedFilter.Insert_(RowID_, "Rows", FieldName_, ConditionType_, FilterValue1_, FilterValue2_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Columns_AdvancedFilter
            For iRow As Integer = 0 To dtColumns_Columns_AdvancedFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns_AdvancedFilter.Rows(iRow).Item("FieldName"), "")
                ConditionType_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Columns_AdvancedFilter.Rows(iRow).Item("ConditionType"), -1)
                FilterValue1_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns_AdvancedFilter.Rows(iRow).Item("FilterValue1"), "")
                FilterValue2_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns_AdvancedFilter.Rows(iRow).Item("FilterValue2"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_AdvancedFilter.Insert_(RowID_, "Columns", FieldName_, ConditionType_, FilterValue1_, FilterValue2_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Filter_AdvancedFilter
            For iRow As Integer = 0 To dtColumns_Filter_AdvancedFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter_AdvancedFilter.Rows(iRow).Item("FieldName"), "")
                ConditionType_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Filter_AdvancedFilter.Rows(iRow).Item("ConditionType"), -1)
                FilterValue1_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter_AdvancedFilter.Rows(iRow).Item("FilterValue1"), "")
                FilterValue2_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter_AdvancedFilter.Rows(iRow).Item("FilterValue2"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_AdvancedFilter.Insert_(RowID_, "Filter", FieldName_, ConditionType_, FilterValue1_, FilterValue2_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            '------Data_AdvancedFilter
            For iRow As Integer = 0 To dtColumns_Data_AdvancedFilter.Rows.Count - 1
                FieldName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data_AdvancedFilter.Rows(iRow).Item("FieldName"), "")
                ConditionType_ = WelmeviaValidation.Validating.GetNumericValue(dtColumns_Data_AdvancedFilter.Rows(iRow).Item("ConditionType"), -1)
                FilterValue1_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data_AdvancedFilter.Rows(iRow).Item("FilterValue1"), "")
                FilterValue2_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data_AdvancedFilter.Rows(iRow).Item("FilterValue2"), "")
                Dim UniqueIdentifierValue As String = SharedSQL.Functions.Get_UniqueIdentifier.ToString
                If PrilaLia_AdvancedFilter.Insert_(RowID_, "Data", FieldName_, ConditionType_, FilterValue1_, FilterValue2_, "", UniqueIdentifierValue) = False Then
                    GoTo FinalLine
                End If
            Next
            ' Only now do the deletes and all inserts take effect together; an earlier jump to
            ' FinalLine leaves the transaction uncommitted.
            Trans.Commit()
            res = True
        Catch ex As Exception
            PublicVariables.LastErrorDesc_ = ex.Message
        End Try
' The connection is closed without a commit on any failure, which rolls back the deletes, so the
' previously saved definition stays as it was.
FinalLine:
        If Cn.State = ConnectionState.Open Then Cn.Close()
        If res = False Then
            Msg.Err(PublicVariables.LastErrorDesc_, "خطا")
        End If
        Return res
    End Function

End Class
