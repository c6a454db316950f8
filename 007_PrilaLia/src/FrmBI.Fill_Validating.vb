' Lets a user lay out a report by choosing row, column, data and filter fields, each kept in its
' own DataTable. FormLoadEvents creates all of these tables, so it has to run before any handler
' that reads them. Adding a field goes through a Validating_ function first, then appends a row,
' refreshes that table's combo and rebuilds the report query with Create_Main_Select. The filter
' button reads the filter type chosen for the selected filter field: None clears its stored
' filters, Basic loads the field's distinct values into the basic filtering control, and Advanced
' opens the advanced control. Both controls are laid over the grid.
Imports WelmeviaLibrary
Imports MelriRia
Imports DevComponents.DotNetBar
Imports PrilaLia.PublicVariables
Imports PrilaLia.SharedSQL
Partial Public Class FrmBI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Applies the filter type picked in cboFilter_dtColumns_Filter to the field selected in
    ''' cbo_dtColumns_Filter. The combo's SelectedIndex doubles as a row index into
    ''' dtColumns_Filter, so the combo items must stay in the same order as that table's rows.
    ''' </summary>
    Private Sub btnFilter_dtColumns_Filter_Click(sender As Object, e As EventArgs) Handles btnFilter_dtColumns_Filter.Click
        ' Index 0 is None, 1 is Basic and 2 is Advanced. Any other index, including -1, matches no
        ' case and does nothing.
        Select Case DirectCast(cboFilter_dtColumns_Filter, ComboBox).SelectedIndex

            Case 0 ' === None
                '=== Basic Filter
                Select Case Current_BasicFilter_DataTabale_
                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                    ' Only a filter-table target resets anything here. Storing index 0 in
                    ' FilterTypeIndex marks the field as having no filter, which matches the
                    ' column's default of 0.
                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر
                        dtColumns_Filter.Rows(DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex)("FilterTypeIndex") = DirectCast(cboFilter_dtColumns_Filter, ComboBox).SelectedIndex
                        ' Commits the edit so the row stays in the Unchanged state, like every
                        ' other edit to these tables.
                        dtColumns_Filter.AcceptChanges()

                        ' The stored filters are keyed by FieldName, the underscored form, not by
                        ' the caption shown in the combo.
                        Dim _ColumnName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter.Rows(DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex)("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Filter_BasicFilter(_ColumnName_)

                End Select

                '=== Advanced Filter
                Select Case Current_AdvancedFilter_DataTabale_
                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر
                        ' Repeats the reset for the advanced side. When both targets are the
                        ' filter table, FilterTypeIndex is simply written twice with the same
                        ' value.
                        dtColumns_Filter.Rows(DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex)("FilterTypeIndex") = DirectCast(cboFilter_dtColumns_Filter, ComboBox).SelectedIndex
                        dtColumns_Filter.AcceptChanges()

                        Dim _ColumnName_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter.Rows(DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex)("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Filter_AdvancedFilter(_ColumnName_)
                End Select

                ' Rebuilds the report query so the filters just removed stop applying.
                Create_Main_Select()

            Case 1 ' === Basic
                ' -1 means no field is selected. The control is hidden and no query runs, because
                ' the row lookup below would fail.
                If DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex = -1 Then
                    UcBI_BasicFiltering1.Visible = False
                    Exit Select
                End If
                If dtColumns_Filter.Rows.Count = 0 Then
                    UcBI_BasicFiltering1.Visible = False
                    Exit Select
                End If

                ' If the basic control was last opened for another table, it is hidden first so
                ' the toggle below turns it on. If it is already open for the filter table, the
                ' toggle closes it instead, so pressing the button again acts as close.
                If Current_BasicFilter_DataTabale_ <> Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر Then UcBI_BasicFiltering1.Visible = False
                Current_BasicFilter_DataTabale_ = Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر
                ' Only one filtering control is shown at a time.
                UcBI_AdvancedFiltering1.Visible = False

                '=== Prepare dtFilter
                Dim dtFilter As New DataTable()
                dtFilter.Columns.Add("FilterValue", Type.GetType("System.String"))

                ' The caption, not FieldName, is used both in the SQL and to read the result
                ' column. This works only if Main_Select names its output columns by caption.
                Dim ColumnName = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter.Rows(DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex)("FieldCaption"), "")
                ' Doubling ] keeps the name inside the brackets. For example, the caption Qty]A
                ' becomes [Qty]]A], which is one identifier.
                Dim SafeColumnName = ColumnName.Replace("]", "]]")

                '==========
                Dim SQL As String = ""
                ' GROUP BY over the chosen column gives each distinct value once, and ORDER BY
                ' sorts them ascending for the pick list.
                SQL += "SELECT TOP(999999999) V.[" & SafeColumnName & "] " & vbCrLf
                SQL += "FROM " & vbCrLf
                ' Wrapping the current Main_Select as derived table V means the values offered
                ' come from the report query as it is now.
                SQL += "(" & Main_Select & ") V" & vbCrLf
                SQL += "GROUP BY V.[" & SafeColumnName & "] " & vbCrLf
                SQL += "ORDER BY V.[" & SafeColumnName & "] ASC " & vbCrLf
                Dim cDataProvider = New PrilaLia.SharedSQL.SharedSQL
                Dim Resault_dt = cDataProvider.Select_As_DataTable(SQL, "")
                '==========


                For i = 0 To Resault_dt.Rows.Count - 1
                    Dim row_ = dtFilter.NewRow
                    ' The unescaped caption is used here because it is the column's name in the
                    ' result, not SQL text.
                    row_.Item("FilterValue") = WelmeviaValidation.Validating.GetStringValue(Resault_dt.Rows(i)(ColumnName), "")
                    dtFilter.Rows.Add(row_)
                Next

                ' AcceptChanges marks the new rows as Unchanged before the control receives the
                ' table.
                dtFilter.AcceptChanges()

                With UcBI_BasicFiltering1
                    .BringToFront()
                    .dtFilter = dtFilter
                    .CalledForm_ = Me
                    ' The control is placed exactly over GridEX1, so it covers the grid while
                    ' open.
                    .Location = DirectCast(GridEX1, Control).Location
                    .Size = DirectCast(GridEX1, Control).Size
                    ' Toggles visibility, so the same button opens and closes the list. This
                    ' relies on the hide step above for a switch between tables.
                    .Visible = Not .Visible
                    ' UserControlLoad runs after dtFilter and CalledForm_ are set, so the control
                    ' sees the new values.
                    .UserControlLoad()
                End With

            ' Advanced filtering runs no query here. It only passes the field caption and lets the
            ' control build its own conditions.
            Case 2 ' === Advance 
                If DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex = -1 Then
                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Select
                End If
                If dtColumns_Filter.Rows.Count = 0 Then
                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Select
                End If
                If Current_AdvancedFilter_DataTabale_ <> Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر Then UcBI_AdvancedFiltering1.Visible = False
                Current_AdvancedFilter_DataTabale_ = Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر

                UcBI_BasicFiltering1.Visible = False
                Dim ColumnName = WelmeviaValidation.Validating.GetStringValue(dtColumns_Filter.Rows(DirectCast(cbo_dtColumns_Filter, ComboBox).SelectedIndex)("FieldCaption"), "")

                With UcBI_AdvancedFiltering1
                    .BringToFront()
                    .CalledForm_ = Me
                    .FilterFieldName = ColumnName
                    .Location = DirectCast(GridEX1, Control).Location
                    .Size = DirectCast(GridEX1, Control).Size
                    .Visible = Not .Visible
                    .UserControlLoad()
                End With

        End Select
    End Sub

    ''' <summary>
    ''' Stores the aggregate picked in cboAggregateFunction on the selected data field, then
    ''' rebuilds the query. Any exception is shown to the user and not rethrown.
    ''' </summary>
    Private Sub btnSaveAggregateFunction_Click(sender As Object, e As EventArgs) Handles btnSaveAggregateFunction.Click
        Try
            '=== Get FieldName
            Dim ColumnName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(DirectCast(cbo_dtColumns_Data, ComboBox).SelectedIndex)("FieldName"), "")

            '=== Get Row of selected column name
            Dim Filter = "FieldName = '" & ColumnName.Replace("'", "''") & "' "
            If dtColumns_Data.Select(Filter).Count > 0 Then
                Dim drColumns_Data = dtColumns_Data.Select(Filter)(0)
                ' Starts at SUM, so an index outside 0 to 4, such as -1, still stores SUM.
                Dim AggregateFunctionName As String = "SUM"
                Select Case DirectCast(cboAggregateFunction, ComboBox).SelectedIndex
                    Case 0
                        AggregateFunctionName = "SUM"
                    Case 1
                        AggregateFunctionName = "COUNT"
                    Case 2
                        AggregateFunctionName = "AVG"
                    Case 3
                        AggregateFunctionName = "MAX"
                    Case 4
                        AggregateFunctionName = "MIN"
                End Select
                ' The function name is stored as text, so only these five values are ever written
                ' by this handler.
                drColumns_Data("AggregateFunction") = AggregateFunctionName
                dtColumns_Data.AcceptChanges()

                ' The new aggregate takes effect only when the report query is rebuilt.
                Create_Main_Select()
            End If
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub


    ''' <summary>
    ''' Builds every field table from scratch, fills the controls, loads a saved report when editing
    ''' or viewing, and builds the first query. The order matters: the tables must exist before
    ''' Fill_Combo, LoadReport_From_DB and Create_Main_Select use them.
    ''' </summary>
    Private Sub FormLoadEvents()

        ' Maximizing is applied before any content is loaded.
        If IsShowMaximized_ Then
            Me.WindowState = FormWindowState.Maximized
        End If

        FormLoad_Validation()

        Set_ucf_Properties()

        ' The row, column and filter tables share one shape. FieldName holds the underscored key
        ' and FieldCaption the text as given. FilterTypeIndex defaults to 0, which is None in the
        ' filter-type combo.
        dtColumns_Rows = New DataTable()
        With dtColumns_Rows
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FieldCaption", Type.GetType("System.String"))
            .Columns.Add("FieldDataType", Type.GetType("System.String"))
            .Columns.Add("FilterTypeIndex", Type.GetType("System.Int32"))
            .Columns("FilterTypeIndex").DefaultValue = 0
        End With

        dtColumns_Columns = New DataTable()
        With dtColumns_Columns
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FieldCaption", Type.GetType("System.String"))
            .Columns.Add("FieldDataType", Type.GetType("System.String"))
            .Columns.Add("FilterTypeIndex", Type.GetType("System.Int32"))
            .Columns("FilterTypeIndex").DefaultValue = 0
        End With

        dtColumns_Filter = New DataTable()
        With dtColumns_Filter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FieldCaption", Type.GetType("System.String"))
            .Columns.Add("FieldDataType", Type.GetType("System.String"))
            .Columns.Add("FilterTypeIndex", Type.GetType("System.Int32"))
            .Columns("FilterTypeIndex").DefaultValue = 0
        End With

        ' The data table also has AggregateFunction, which the add routine sets to SUM and the
        ' aggregate button can change.
        dtColumns_Data = New DataTable()
        With dtColumns_Data
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FieldCaption", Type.GetType("System.String"))
            .Columns.Add("FieldDataType", Type.GetType("System.String"))
            .Columns.Add("AggregateFunction", Type.GetType("System.String"))
            .Columns.Add("FilterTypeIndex", Type.GetType("System.Int32"))
            .Columns("FilterTypeIndex").DefaultValue = 0
        End With


        '==Tables for Basic Filters
        dtColumns_Rows_BasicFilter = New DataTable()
        With dtColumns_Rows_BasicFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FilterValue", Type.GetType("System.String"))
        End With

        dtColumns_Columns_BasicFilter = New DataTable()
        With dtColumns_Columns_BasicFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FilterValue", Type.GetType("System.String"))
        End With

        dtColumns_Filter_BasicFilter = New DataTable()
        With dtColumns_Filter_BasicFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FilterValue", Type.GetType("System.String"))
        End With

        dtColumns_Data_BasicFilter = New DataTable()
        With dtColumns_Data_BasicFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("FilterValue", Type.GetType("System.String"))
        End With

        '==Tables for Advanced Filters
        dtColumns_Rows_AdvancedFilter = New DataTable()
        With dtColumns_Rows_AdvancedFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("ConditionType", Type.GetType("System.Int32"))
            .Columns.Add("FilterValue1", Type.GetType("System.String"))
            .Columns.Add("FilterValue2", Type.GetType("System.String"))
        End With

        dtColumns_Columns_AdvancedFilter = New DataTable()
        With dtColumns_Columns_AdvancedFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("ConditionType", Type.GetType("System.Int32"))
            .Columns.Add("FilterValue1", Type.GetType("System.String"))
            .Columns.Add("FilterValue2", Type.GetType("System.String"))
        End With

        dtColumns_Filter_AdvancedFilter = New DataTable()
        With dtColumns_Filter_AdvancedFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("ConditionType", Type.GetType("System.Int32"))
            .Columns.Add("FilterValue1", Type.GetType("System.String"))
            .Columns.Add("FilterValue2", Type.GetType("System.String"))
        End With

        dtColumns_Data_AdvancedFilter = New DataTable()
        With dtColumns_Data_AdvancedFilter
            .Columns.Add("FieldName", Type.GetType("System.String"))
            .Columns.Add("ConditionType", Type.GetType("System.Int32"))
            .Columns.Add("FilterValue1", Type.GetType("System.String"))
            .Columns.Add("FilterValue2", Type.GetType("System.String"))
        End With


        '=== Empty & Fill Grid and Combo
        DirectCast(cboFilter_dtColumns_Rows, ComboBox).SelectedIndex = 0

        Fill_Combo()
        Fill_Grid()


        ' NewMode leaves every table empty. EditMode and ViewMode both fill them from the saved
        ' report before the query is built.
        Select Case FormMode_
            Case Enums.FrmNewEditModes.NewMode

            Case Enums.FrmNewEditModes.EditMode
                LoadReport_From_DB()
            Case Enums.FrmNewEditModes.ViewMode
                LoadReport_From_DB()
        End Select

        ' Built after loading, so the first query reflects any saved fields.
        Create_Main_Select()

        ' Access rules and settings are applied last, after the tables and controls hold their
        ' final content.
        SetUserAccess()

        LoadSettings()


    End Sub


    Private Sub CLEAR_DATA_()

    End Sub


    Public Sub Fill_Grid()

    End Sub

    Private Sub Fill_Combo()
        Try


        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub Set_ucf_Properties()
        Try


        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub

    Private Sub FormLoad_Validation()
        Try


        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try
    End Sub


#Region "Validating"


    ''' <summary>
    ''' Returns False and shows an error if the field is already a data, row or column field. A
    ''' field may hold only one of these three roles, but the filter table is not checked, so it can
    ''' also be a filter.
    ''' </summary>
    Private Function Validating_dtColumns_Rows_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean
        ' The name is normalised the same way the add routine stores it. Comparisons are also
        ' case-insensitive, so Unit Price becomes Unit_Price and matches a stored UNIT_PRICE.
        Dim ColumnName2_ = ColumnName_.Trim()
        ColumnName2_ = ColumnName2_.Replace(" ", "_")
        ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


        For i = 0 To dtColumns_Data.Rows.Count - 1
            If (dtColumns_Data.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد سطر اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای داده مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next

        For i = 0 To dtColumns_Rows.Rows.Count - 1
            If (dtColumns_Rows.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد سطر اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای سطر مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next

        For i = 0 To dtColumns_Columns.Rows.Count - 1
            If (dtColumns_Columns.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد سطر اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای ستون مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next


        Return True


    End Function


    ''' <summary>
    ''' Data fields must allow arithmetic, so the type check runs before the duplicate checks. A
    ''' rejected type stops validation before any table is scanned.
    ''' </summary>
    Private Function Validating_dtColumns_Data_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean
        Dim ColumnName2_ = ColumnName_.Trim()
        ColumnName2_ = ColumnName2_.Replace(" ", "_")
        ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


        ' Compares full .NET type names case-insensitively. For example, System.Decimal passes,
        ' while System.String or System.Guid is rejected. Any type not in this list passes.
        If ColumnDataType_.ToUpper = ("System.String").ToUpper Or
       ColumnDataType_.ToUpper = ("System.DateTime").ToUpper Or
       ColumnDataType_.ToUpper = ("System.TimeSpan").ToUpper Or
       ColumnDataType_.ToUpper = ("System.Boolean").ToUpper Or
       ColumnDataType_.ToUpper = ("System.Guid").ToUpper Then
            Msg.Err("این فیلد نمی تواند به عنوان فیلد داده اضافه شود" & vbCrLf & vbCrLf & "در فیلدهای داده باید قابلیت انجام عملیات ریاضی روی آنها موجود باشد", "خطا")
            Return False
        End If

        ' The same three-way duplicate check as for row fields, so a data field cannot also be a
        ' row or column field.
        For i = 0 To dtColumns_Data.Rows.Count - 1
            If (dtColumns_Data.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد داده اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای داده مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next

        For i = 0 To dtColumns_Rows.Rows.Count - 1
            If (dtColumns_Rows.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد داده اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای سطر مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next

        For i = 0 To dtColumns_Columns.Rows.Count - 1
            If (dtColumns_Columns.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد داده اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای ستون مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next


        Return True


    End Function


    ''' <summary>
    ''' Mirrors the row-field check: the field must not already be a data, row or column field.
    ''' </summary>
    Private Function Validating_dtColumns_Columns_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean
        Dim ColumnName2_ = ColumnName_.Trim()
        ColumnName2_ = ColumnName2_.Replace(" ", "_")
        ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


        For i = 0 To dtColumns_Data.Rows.Count - 1
            If (dtColumns_Data.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد ستون اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای داده مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next

        For i = 0 To dtColumns_Rows.Rows.Count - 1
            If (dtColumns_Rows.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد ستون اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای سطر مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next

        For i = 0 To dtColumns_Columns.Rows.Count - 1
            If (dtColumns_Columns.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد ستون اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای ستون مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next


        Return True


    End Function


    ''' <summary>
    ''' Only duplicates inside the filter table are rejected, so a row, column or data field can
    ''' also be added as a filter.
    ''' </summary>
    Private Function Validating_dtColumns_Filter_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean
        Dim ColumnName2_ = ColumnName_.Trim()
        ColumnName2_ = ColumnName2_.Replace(" ", "_")
        ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


        For i = 0 To dtColumns_Filter.Rows.Count - 1
            If (dtColumns_Filter.Rows(i)("FieldName").ToUpper = ColumnName2_.ToUpper) Then
                Msg.Err("این فیلد نمی تواند به عنوان فیلد فیلتر اضافه شود" & vbCrLf & vbCrLf & "زیرا این فیلد قبلا در فیلدهای فیلتر مورد استفاده قرار گرفته است", "خطا")
                Return False
            End If
        Next


        Return True


    End Function

#End Region

#Region "My Procedures"
    ''' <summary>
    ''' Adds a row field after validation and returns True only when the row was added. It returns
    ''' False on a rejected field or an exception, and the exception's message is shown.
    ''' </summary>
    Private Function dtColumns_Rows_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean
        Dim Result_ = False
        Try

            If Validating_dtColumns_Rows_Add(ColumnName_, ColumnDataType_) = False Then Return False


            ' The validator does not return its normalised name, so the same Trim and underscore
            ' steps are repeated here to keep the stored key matching what was checked.
            Dim ColumnName2_ = ColumnName_.Trim()
            ColumnName2_ = ColumnName2_.Replace(" ", "_")
            ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


            Dim row_ = dtColumns_Rows.NewRow
            row_("FieldName") = ColumnName2_
            ' The caption keeps the original text with spaces, while FieldName holds the
            ' underscored key.
            row_("FieldCaption") = ColumnName_
            row_("FieldDataType") = ColumnDataType_
            dtColumns_Rows.Rows.Add(row_)
            dtColumns_Rows.AcceptChanges()


            ' The combo is refilled before the query is rebuilt, so its selection points at the
            ' new row.
            Fill_Combo_cbodtColumns_Rows()
            Create_Main_Select()

            Result_ = True


        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Adds a data field the same way as a row field, with SUM as the starting aggregate.
    ''' </summary>
    Private Function dtColumns_Data_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean

        Dim Result_ = False
        Try

            If Validating_dtColumns_Data_Add(ColumnName_, ColumnDataType_) = False Then Return False


            Dim ColumnName2_ = ColumnName_.Trim()
            ColumnName2_ = ColumnName2_.Replace(" ", "_")
            ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


            Dim row_ = dtColumns_Data.NewRow
            row_("FieldName") = ColumnName2_
            row_("FieldCaption") = ColumnName_
            row_("FieldDataType") = ColumnDataType_
            ' SUM matches index 0 of the aggregate combo and the default used by the aggregate
            ' button.
            row_("AggregateFunction") = "SUM"
            dtColumns_Data.Rows.Add(row_)
            dtColumns_Data.AcceptChanges()

            Fill_Combo_cbodtColumns_Data()
            Create_Main_Select()

            Result_ = True

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Adds a column field following the same validate, append, refresh and rebuild steps as a row
    ''' field.
    ''' </summary>
    Private Function dtColumns_Columns_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean
        Dim Result_ = False
        Try

            If Validating_dtColumns_Columns_Add(ColumnName_, ColumnDataType_) = False Then Return False


            Dim ColumnName2_ = ColumnName_.Trim()
            ColumnName2_ = ColumnName2_.Replace(" ", "_")
            ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


            Dim row_ = dtColumns_Columns.NewRow
            row_("FieldName") = ColumnName2_
            row_("FieldCaption") = ColumnName_
            row_("FieldDataType") = ColumnDataType_
            dtColumns_Columns.Rows.Add(row_)
            dtColumns_Columns.AcceptChanges()


            Fill_Combo_cbodtColumns_Columns()
            Create_Main_Select()

            Result_ = True


        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return Result_
    End Function


    ''' <summary>
    ''' Adds a filter field. New rows take FilterTypeIndex 0 from the column default, so a new
    ''' filter field starts with no filter.
    ''' </summary>
    Private Function dtColumns_Filter_Add(ColumnName_ As String, ColumnDataType_ As String) As Boolean

        Dim Result_ = False
        Try

            If Validating_dtColumns_Filter_Add(ColumnName_, ColumnDataType_) = False Then Return False


            Dim ColumnName2_ = ColumnName_.Trim()
            ColumnName2_ = ColumnName2_.Replace(" ", "_")
            ColumnName2_ = WelmeviaValidation.Validating.GetStringValue(ColumnName2_, "")


            Dim row_ = dtColumns_Filter.NewRow
            row_("FieldName") = ColumnName2_
            row_("FieldCaption") = ColumnName_
            row_("FieldDataType") = ColumnDataType_
            dtColumns_Filter.Rows.Add(row_)
            dtColumns_Filter.AcceptChanges()

            Fill_Combo_cbodtColumns_Filter()
            Create_Main_Select()

            Result_ = True

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return Result_
    End Function


    ''' <summary>
    ''' Rebuilds the row-field combo from dtColumns_Rows in row order. Item index therefore equals
    ''' row index, which the handlers rely on when they use SelectedIndex as a row index.
    ''' </summary>
    Private Sub Fill_Combo_cbodtColumns_Rows()
        ' The panel is hidden first and shown again only if at least one field exists, so an empty
        ' list leaves it hidden.
        DirectCast(PanelEx_dtColumns_Rows, Control).Visible = False
        cbo_dtColumns_Rows.Items.Clear()
        Dim cboText_ As String
        For i = 0 To dtColumns_Rows.Rows.Count - 1
            cboText_ = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(i).Item("FieldCaption"), "")
            cbo_dtColumns_Rows.Items.Add(cboText_)
        Next
        If cbo_dtColumns_Rows.Items.Count > 0 Then
            ' Selects the last item, which is the field just added by dtColumns_Rows_Add.
            DirectCast(cbo_dtColumns_Rows, ComboBox).SelectedIndex = cbo_dtColumns_Rows.Items.Count - 1
            DirectCast(PanelEx_dtColumns_Rows, Control).Visible = True
        End If
    End Sub

#End Region

End Class
