' Manages the filter controls for the row, column, data and filter field lists. Picking a field
' restores its saved filter mode (and, for data fields, its aggregate function). Picking a mode
' shows a button whose click does one of three things: mode 0 clears that field's filters and
' calls Create_Main_Select; mode 1 opens the basic overlay with the field's distinct values,
' queried from PublicVariables.Main_Select; mode 2 opens the advanced overlay for the field.
' Current_BasicFilter_DataTabale_ and Current_AdvancedFilter_DataTabale_ record which field table
' each overlay last served, and that decides whether a click clears, toggles or opens an overlay.
Imports WelmeviaLibrary

Partial Public Class FrmBI

    Inherits System.Windows.Forms.Form

#Region "Form Handel"
#Region "Field Selecting"

    ''' <summary>
    ''' Fires when a data field is chosen. It hides both overlays and restores the field's saved
    ''' filter mode from FilterTypeIndex, with 0 passed as the fallback. Setting
    ''' cboFilter_dtColumns_Data.SelectedIndex here raises that combo's own SelectedIndexChanged,
    ''' which then refreshes the filter button. If no field is selected, Rows(-1) throws, and the
    ''' Catch shows the message.
    ''' </summary>
    Private Sub cbo_dtColumns_Data_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbo_dtColumns_Data.SelectedIndexChanged

        Try

            UcBI_BasicFiltering1.Visible = False
            UcBI_AdvancedFiltering1.Visible = False
            ' Both field handlers read back the FilterTypeIndex that the mode-0 branch of the
            ' click handlers writes. A field cleared earlier therefore comes back in scroll mode.
            cboFilter_dtColumns_Data.SelectedIndex = Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FilterTypeIndex"), 0))
            ' The combo is reset to 0 before the lookup, so an empty or unrecognised
            ' AggregateFunction leaves the first entry selected. That is the same position as
            ' "SUM".
            cboAggregateFunction.SelectedIndex = 0

            Dim AggregateFunction_ As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("AggregateFunction"), "")
            ' Upper-casing makes the match case-insensitive. For example, a stored "avg" becomes
            ' "AVG" and selects index 2. A stored "Median" matches no case and keeps index 0.
            Select Case AggregateFunction_.ToUpper()

                Case "SUM"
                    cboAggregateFunction.SelectedIndex = 0

                Case "COUNT"
                    cboAggregateFunction.SelectedIndex = 1

                Case "AVG"
                    cboAggregateFunction.SelectedIndex = 2

                Case "MAX"
                    cboAggregateFunction.SelectedIndex = 3

                Case "MIN"
                    cboAggregateFunction.SelectedIndex = 4

            End Select

        Catch ex As Exception
            ' Any failure while reading the row or setting a combo ends here, so the handler never
            ' throws back into the event.
            Msg.Err(ex.Message, "خطا")
        End Try

    End Sub

    ''' <summary>
    ''' Does the same restore for the filter field list, without an aggregate function. A missing
    ''' selection index is again caught and reported.
    ''' </summary>
    Private Sub cbo_dtColumns_Filter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbo_dtColumns_Filter.SelectedIndexChanged

        Try

            UcBI_BasicFiltering1.Visible = False
            UcBI_AdvancedFiltering1.Visible = False
            cboFilter_dtColumns_Filter.SelectedIndex = Convert.ToInt32(WelmeviaValidation.Validating.GetNumericValue(dtColumns_Filter.Rows(cbo_dtColumns_Filter.SelectedIndex).Item("FilterTypeIndex"), 0))

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

    End Sub

#End Region

#Region "Filter Selecting"

    ''' <summary>
    ''' The button is hidden and its image cleared first. Only indexes 0, 1 and 2 make it visible
    ''' again, so -1 or any other value leaves no button. The icon order (scroll, funnel, find) must
    ''' stay in step with the Case 0/1/2 branches of btnFilter_dtColumns_Rows_Click. Both overlays
    ''' are hidden so one opened under the previous mode does not linger.
    ''' </summary>
    Private Sub cboFilter_dtColumns_Rows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFilter_dtColumns_Rows.SelectedIndexChanged

        Me.btnFilter_dtColumns_Rows.Visible = False
        Me.btnFilter_dtColumns_Rows.Image = Nothing
        UcBI_BasicFiltering1.Visible = False
        UcBI_AdvancedFiltering1.Visible = False
        Select Case Me.cboFilter_dtColumns_Rows.SelectedIndex

            Case 0
                Me.btnFilter_dtColumns_Rows.Visible = True
                Me.btnFilter_dtColumns_Rows.Image = My.Resources.scroll

            Case 1
                Me.btnFilter_dtColumns_Rows.Visible = True
                Me.btnFilter_dtColumns_Rows.Image = My.Resources.funnel

            Case 2
                Me.btnFilter_dtColumns_Rows.Visible = True
                Me.btnFilter_dtColumns_Rows.Image = My.Resources.find

        End Select

    End Sub

    ''' <summary>
    ''' Uses the same 0/1/2 to scroll/funnel/find scheme for the column field list. Its indexes are
    ''' the values btnFilter_dtColumns_Columns_Click switches on.
    ''' </summary>
    Private Sub cboFilter_dtColumns_Columns_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFilter_dtColumns_Columns.SelectedIndexChanged

        Me.btnFilter_dtColumns_Columns.Visible = False
        Me.btnFilter_dtColumns_Columns.Image = Nothing
        UcBI_BasicFiltering1.Visible = False
        UcBI_AdvancedFiltering1.Visible = False
        Select Case Me.cboFilter_dtColumns_Columns.SelectedIndex

            Case 0
                Me.btnFilter_dtColumns_Columns.Visible = True
                Me.btnFilter_dtColumns_Columns.Image = My.Resources.scroll

            Case 1
                Me.btnFilter_dtColumns_Columns.Visible = True
                Me.btnFilter_dtColumns_Columns.Image = My.Resources.funnel

            Case 2
                Me.btnFilter_dtColumns_Columns.Visible = True
                Me.btnFilter_dtColumns_Columns.Image = My.Resources.find

        End Select

    End Sub

    ''' <summary>
    ''' Uses the same scheme for the data field list. This handler also runs indirectly when
    ''' cbo_dtColumns_Data_SelectedIndexChanged restores a saved mode.
    ''' </summary>
    Private Sub cboFilter_dtColumns_Data_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFilter_dtColumns_Data.SelectedIndexChanged

        Me.btnFilter_dtColumns_Data.Visible = False
        Me.btnFilter_dtColumns_Data.Image = Nothing
        UcBI_BasicFiltering1.Visible = False
        UcBI_AdvancedFiltering1.Visible = False
        Select Case Me.cboFilter_dtColumns_Data.SelectedIndex

            Case 0
                Me.btnFilter_dtColumns_Data.Visible = True
                Me.btnFilter_dtColumns_Data.Image = My.Resources.scroll

            Case 1
                Me.btnFilter_dtColumns_Data.Visible = True
                Me.btnFilter_dtColumns_Data.Image = My.Resources.funnel

            Case 2
                Me.btnFilter_dtColumns_Data.Visible = True
                Me.btnFilter_dtColumns_Data.Image = My.Resources.find

        End Select

    End Sub

    ''' <summary>
    ''' Uses the same scheme for the filter field list. It is reached directly or through
    ''' cbo_dtColumns_Filter_SelectedIndexChanged restoring FilterTypeIndex.
    ''' </summary>
    Private Sub cboFilter_dtColumns_Filter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFilter_dtColumns_Filter.SelectedIndexChanged

        Me.btnFilter_dtColumns_Filter.Visible = False
        Me.btnFilter_dtColumns_Filter.Image = Nothing
        UcBI_BasicFiltering1.Visible = False
        UcBI_AdvancedFiltering1.Visible = False
        Select Case Me.cboFilter_dtColumns_Filter.SelectedIndex

            Case 0
                Me.btnFilter_dtColumns_Filter.Visible = True
                Me.btnFilter_dtColumns_Filter.Image = My.Resources.scroll

            Case 1
                Me.btnFilter_dtColumns_Filter.Visible = True
                Me.btnFilter_dtColumns_Filter.Image = My.Resources.funnel

            Case 2
                Me.btnFilter_dtColumns_Filter.Visible = True
                Me.btnFilter_dtColumns_Filter.Image = My.Resources.find

        End Select

    End Sub

#End Region

#Region "Filtering"

    ''' <summary>
    ''' Dispatches on the mode chosen for the row field list. 0 clears the field's filters and
    ''' rebuilds the main select, 1 opens the basic overlay and 2 opens the advanced overlay.
    ''' </summary>
    Private Sub btnFilter_dtColumns_Rows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter_dtColumns_Rows.Click

        Select Case Me.cboFilter_dtColumns_Rows.SelectedIndex

#Region " صفر (Scroll) "
            ' Clearing happens only inside the branch whose state value names the row field table.
            ' If either overlay last served another table, that block writes and deletes nothing,
            ' but Create_Main_Select still runs.
            Case 0
#Region "Basic"
                Select Case Current_BasicFilter_DataTabale_
                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                        ' Stores the current mode (0) on the selected row so that reselecting the
                        ' field restores scroll mode. AcceptChanges commits the edit at once,
                        ' leaving the row Unchanged.
                        dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FilterTypeIndex") = Me.cboFilter_dtColumns_Rows.SelectedIndex
                        dtColumns_Rows.AcceptChanges()

                        ' Deletion is keyed on FieldName, while the overlays below are given
                        ' FieldCaption. The two columns are used for different purposes and should
                        ' not be swapped.
                        Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Rows_BasicFilter(FieldName)

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                End Select
#End Region

#Region "Advanced"
                ' The advanced block is evaluated independently after the basic one. When both
                ' state values point at the row table, both the basic and the advanced filter
                ' entries for the field are deleted.
                Select Case Current_AdvancedFilter_DataTabale_
                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                        dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FilterTypeIndex") = Me.cboFilter_dtColumns_Rows.SelectedIndex
                        dtColumns_Rows.AcceptChanges()

                        Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Rows_AdvancedFilter(FieldName)

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                End Select
#End Region

                ' Rebuilds the main select after the deletions, so the removed filters no longer
                ' shape later queries, including the distinct-value query of mode 1.
                Create_Main_Select()

#End Region

#Region " یک (Funnel) "
            Case 1

                ' Guards against indexing Rows with -1 or against an empty field table. In either
                ' case the basic overlay is hidden and nothing is queried.
                If Me.cbo_dtColumns_Rows.SelectedIndex = -1 Then

                    UcBI_BasicFiltering1.Visible = False
                    Exit Sub

                End If
                If dtColumns_Rows.Rows.Count = 0 Then

                    UcBI_BasicFiltering1.Visible = False
                    Exit Sub

                End If

                ' If the overlay last served another table, it is hidden first so that the toggle
                ' below turns it on. If it already serves the row table, the toggle flips it. For
                ' example, visible True for rows gives False, so a second click closes it; visible
                ' True for data is set False and then toggled to True.
                If Current_BasicFilter_DataTabale_ <> Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر Then UcBI_BasicFiltering1.Visible = False
                Current_BasicFilter_DataTabale_ = Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر
                ' Only one overlay covers the grid at a time.
                UcBI_AdvancedFiltering1.Visible = False

                ' Holds one string column, FilterValue, which receives each distinct value of the
                ' field as text for the overlay.
                Dim dtFilter As New DataTable
                dtFilter.Columns.Add("FilterValue", Type.GetType("System.String"))

                ' The caption is used as the column name of the Main_Select result, both in the
                ' SQL and when reading fdt below.
                Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FieldCaption"), "")
                Dim sql As String = ""
                ' Wraps the current main select as derived table V and groups by the field, giving
                ' one row per distinct value in ascending order. A ] in the caption is doubled to
                ' keep it inside the bracketed identifier. For example, A]B becomes [A]]B].
                sql = sql + "SELECT TOP(999999999) V.[" & FieldName.Replace("]", "]]") & "] " & vbCrLf
                sql = sql + "FROM " & vbCrLf
                sql = sql + "(" & PublicVariables.Main_Select & ") V" & vbCrLf
                sql = sql + "GROUP BY V.[" & FieldName.Replace("]", "]]") & "] " & vbCrLf
                sql = sql + "ORDER BY V.[" & FieldName.Replace("]", "]]") & "] ASC " & vbCrLf

                Dim shrd As New SharedSQL.SharedSQL
                ' Runs the built SQL through SharedSQL, with an empty string as the second
                ' argument.
                Dim fdt As DataTable = shrd.Select_As_DataTable(sql, "")

                Dim drw As DataRow
                ' Copies each distinct value into dtFilter by name, using "" as the fallback
                ' passed to GetStringValue. An empty result gives an empty list.
                For i As Integer = 0 To fdt.Rows.Count - 1

                    drw = dtFilter.NewRow
                    drw("FilterValue") = WelmeviaValidation.Validating.GetStringValue(fdt.Rows(i).Item(FieldName), "")
                    dtFilter.Rows.Add(drw)

                Next
                dtFilter.AcceptChanges()

                ' Sizes the overlay exactly over GridEX1 and brings it to the front.
                ' UserControlLoad is called last so that dtFilter and CalledForm_ are already set
                ' when it runs.
                With UcBI_BasicFiltering1
                    .BringToFront()
                    .dtFilter = dtFilter
                    .CalledForm_ = Me
                    .Location = GridEX1.Location
                    .Size = GridEX1.Size
                    .Visible = Not .Visible
                    .UserControlLoad()
                End With

#End Region

#Region " دو (Find) "
            ' Applies the same guards as mode 1, but runs no query. The advanced overlay receives
            ' only the field caption.
            Case 2

                If Me.cbo_dtColumns_Rows.SelectedIndex = -1 Then

                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Sub

                End If
                If dtColumns_Rows.Rows.Count = 0 Then

                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Sub

                End If

                ' Uses the same hide-then-toggle rule as the basic overlay, keyed on
                ' Current_AdvancedFilter_DataTabale_, which is then set to the row table.
                If Current_AdvancedFilter_DataTabale_ <> Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر Then UcBI_AdvancedFiltering1.Visible = False
                Current_AdvancedFilter_DataTabale_ = Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر
                UcBI_BasicFiltering1.Visible = False
                ' FieldCaption is passed as FilterFieldName, matching the column naming that
                ' Main_Select uses in the mode-1 query.
                Dim FieldCaption As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Rows.Rows(cbo_dtColumns_Rows.SelectedIndex).Item("FieldCaption"), "")

                ' Each call sets CalledForm_ to this form and repositions the overlay over GridEX1
                ' before UserControlLoad.
                With UcBI_AdvancedFiltering1
                    .BringToFront()
                    .CalledForm_ = Me
                    .FilterFieldName = FieldCaption
                    .Location = GridEX1.Location
                    .Size = GridEX1.Size
                    .Visible = Not .Visible
                    .UserControlLoad()
                End With

#End Region

        End Select

    End Sub

    ''' <summary>
    ''' Mirrors the row handler for the column field list, using dtColumns_Columns,
    ''' cbo_dtColumns_Columns and the column-table state value.
    ''' </summary>
    Private Sub btnFilter_dtColumns_Columns_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter_dtColumns_Columns.Click

        Select Case Me.cboFilter_dtColumns_Columns.SelectedIndex

#Region " صفر (Scroll) "
            ' Acts only when an overlay last served the column table. It saves mode 0 in
            ' FilterTypeIndex and deletes that field's basic and/or advanced filter entries by
            ' FieldName.
            Case 0
#Region "Basic"
                Select Case Current_BasicFilter_DataTabale_
                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                        dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FilterTypeIndex") = Me.cboFilter_dtColumns_Columns.SelectedIndex
                        dtColumns_Columns.AcceptChanges()

                        Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Columns_BasicFilter(FieldName)

                End Select
#End Region

#Region "Advanced"
                Select Case Current_AdvancedFilter_DataTabale_
                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                        dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FilterTypeIndex") = Me.cboFilter_dtColumns_Columns.SelectedIndex
                        dtColumns_Columns.AcceptChanges()

                        Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Columns_AdvancedFilter(FieldName)

                End Select
#End Region

                ' Runs whether or not anything was deleted above.
                Create_Main_Select()

#End Region

#Region " یک (Funnel) "
            Case 1

                ' Hides the basic overlay and returns when no column field is selected or the list
                ' is empty, avoiding Rows(-1).
                If Me.cbo_dtColumns_Columns.SelectedIndex = -1 Then

                    UcBI_BasicFiltering1.Visible = False
                    Exit Sub

                End If
                If dtColumns_Columns.Rows.Count = 0 Then

                    UcBI_BasicFiltering1.Visible = False
                    Exit Sub

                End If

                ' Switching the basic overlay from another table to the column table hides it
                ' first, so this click shows it. A repeat click on the same table closes it.
                If Current_BasicFilter_DataTabale_ <> Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون Then UcBI_BasicFiltering1.Visible = False
                Current_BasicFilter_DataTabale_ = Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون
                UcBI_AdvancedFiltering1.Visible = False

                Dim dtFilter As New DataTable
                dtFilter.Columns.Add("FilterValue", Type.GetType("System.String"))

                ' Builds the same distinct-value query on the column field's caption, escaping ]
                ' by doubling it.
                Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FieldCaption"), "")
                Dim sql As String = ""
                sql = sql + "SELECT TOP(999999999) V.[" & FieldName.Replace("]", "]]") & "] " & vbCrLf
                sql = sql + "FROM " & vbCrLf
                sql = sql + "(" & PublicVariables.Main_Select & ") V" & vbCrLf
                sql = sql + "GROUP BY V.[" & FieldName.Replace("]", "]]") & "] " & vbCrLf
                sql = sql + "ORDER BY V.[" & FieldName.Replace("]", "]]") & "] ASC " & vbCrLf

                Dim shrd As New SharedSQL.SharedSQL
                Dim fdt As DataTable = shrd.Select_As_DataTable(sql, "")

                Dim drw As DataRow
                For i As Integer = 0 To fdt.Rows.Count - 1

                    drw = dtFilter.NewRow
                    drw("FilterValue") = WelmeviaValidation.Validating.GetStringValue(fdt.Rows(i).Item(FieldName), "")
                    dtFilter.Rows.Add(drw)

                Next
                ' Commits the new rows before the table is handed to the overlay.
                dtFilter.AcceptChanges()

                With UcBI_BasicFiltering1
                    .BringToFront()
                    .dtFilter = dtFilter
                    .CalledForm_ = Me
                    .Location = GridEX1.Location
                    .Size = GridEX1.Size
                    .Visible = Not .Visible
                    .UserControlLoad()
                End With

#End Region

#Region " دو (Find) "
            ' Applies the same guards for the advanced overlay on the column field list.
            Case 2

                If Me.cbo_dtColumns_Columns.SelectedIndex = -1 Then

                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Sub

                End If
                If dtColumns_Columns.Rows.Count = 0 Then

                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Sub

                End If

                ' Hides the advanced overlay when it served another table, then records the column
                ' table so the toggle at .Visible opens it.
                If Current_AdvancedFilter_DataTabale_ <> Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون Then UcBI_AdvancedFiltering1.Visible = False
                Current_AdvancedFilter_DataTabale_ = Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون
                UcBI_BasicFiltering1.Visible = False
                Dim FieldCaption As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Columns.Rows(cbo_dtColumns_Columns.SelectedIndex).Item("FieldCaption"), "")

                With UcBI_AdvancedFiltering1
                    .BringToFront()
                    .CalledForm_ = Me
                    .FilterFieldName = FieldCaption
                    .Location = GridEX1.Location
                    .Size = GridEX1.Size
                    .Visible = Not .Visible
                    .UserControlLoad()
                End With

#End Region

        End Select

    End Sub

    ''' <summary>
    ''' Mirrors the row handler for the data field list, using dtColumns_Data and the data-table
    ''' state value.
    ''' </summary>
    Private Sub btnFilter_dtColumns_Data_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter_dtColumns_Data.Click

        Select Case Me.cboFilter_dtColumns_Data.SelectedIndex

#Region " صفر (Scroll) "
            ' Saves mode 0 and clears only when an overlay last served the data table. This saved
            ' value is what cbo_dtColumns_Data_SelectedIndexChanged reads back.
            Case 0
#Region "Basic"
                Select Case Current_BasicFilter_DataTabale_
                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                        dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FilterTypeIndex") = Me.cboFilter_dtColumns_Data.SelectedIndex
                        dtColumns_Data.AcceptChanges()

                        Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Data_BasicFilter(FieldName)

                    Case Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                End Select
#End Region

#Region "Advanced"
                Select Case Current_AdvancedFilter_DataTabale_
                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                        dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FilterTypeIndex") = Me.cboFilter_dtColumns_Data.SelectedIndex
                        dtColumns_Data.AcceptChanges()

                        Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FieldName"), "")
                        Delete_FiledFilters_From_dtColumns_Data_AdvancedFilter(FieldName)

                    Case Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                End Select
#End Region

                ' Rebuilds the main select after any deletion for the data field.
                Create_Main_Select()

#End Region

#Region " یک (Funnel) "
            Case 1

                ' Hides the basic overlay and exits when no data field is selected or the data
                ' field list is empty.
                If Me.cbo_dtColumns_Data.SelectedIndex = -1 Then

                    UcBI_BasicFiltering1.Visible = False
                    Exit Sub

                End If
                If dtColumns_Data.Rows.Count = 0 Then

                    UcBI_BasicFiltering1.Visible = False
                    Exit Sub

                End If

                ' Uses the same hide-then-toggle rule, now keyed on the data table.
                If Current_BasicFilter_DataTabale_ <> Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده Then UcBI_BasicFiltering1.Visible = False
                Current_BasicFilter_DataTabale_ = Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده
                UcBI_AdvancedFiltering1.Visible = False

                Dim dtFilter As New DataTable
                dtFilter.Columns.Add("FilterValue", Type.GetType("System.String"))

                ' Groups Main_Select by the data field's caption to list its distinct values,
                ' ordered ascending.
                Dim FieldName As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FieldCaption"), "")
                Dim sql As String = ""
                sql = sql + "SELECT TOP(999999999) V.[" & FieldName.Replace("]", "]]") & "] " & vbCrLf
                sql = sql + "FROM " & vbCrLf
                sql = sql + "(" & PublicVariables.Main_Select & ") V" & vbCrLf
                sql = sql + "GROUP BY V.[" & FieldName.Replace("]", "]]") & "] " & vbCrLf
                sql = sql + "ORDER BY V.[" & FieldName.Replace("]", "]]") & "] ASC " & vbCrLf

                Dim shrd As New SharedSQL.SharedSQL
                Dim fdt As DataTable = shrd.Select_As_DataTable(sql, "")

                Dim drw As DataRow
                For i As Integer = 0 To fdt.Rows.Count - 1

                    drw = dtFilter.NewRow
                    drw("FilterValue") = WelmeviaValidation.Validating.GetStringValue(fdt.Rows(i).Item(FieldName), "")
                    dtFilter.Rows.Add(drw)

                Next
                dtFilter.AcceptChanges()

                ' Places the basic overlay over GridEX1 and loads it with the data field's values.
                With UcBI_BasicFiltering1
                    .BringToFront()
                    .dtFilter = dtFilter
                    .CalledForm_ = Me
                    .Location = GridEX1.Location
                    .Size = GridEX1.Size
                    .Visible = Not .Visible
                    .UserControlLoad()
                End With

#End Region

#Region " دو (Find) "
            ' Applies the same guards for the advanced overlay on the data field list.
            Case 2

                If Me.cbo_dtColumns_Data.SelectedIndex = -1 Then

                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Sub

                End If
                If dtColumns_Data.Rows.Count = 0 Then

                    UcBI_AdvancedFiltering1.Visible = False
                    Exit Sub

                End If

                ' Hides the advanced overlay if it served another table, then records the data
                ' table before toggling.
                If Current_AdvancedFilter_DataTabale_ <> Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده Then UcBI_AdvancedFiltering1.Visible = False
                Current_AdvancedFilter_DataTabale_ = Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده
                UcBI_BasicFiltering1.Visible = False
                ' The caption read here becomes FilterFieldName of the advanced overlay.
                Dim FieldCaption As String = WelmeviaValidation.Validating.GetStringValue(dtColumns_Data.Rows(cbo_dtColumns_Data.SelectedIndex).Item("FieldCaption"), "")

                With UcBI_AdvancedFiltering1
                    .BringToFront()
                    .CalledForm_ = Me
                    .FilterFieldName = FieldCaption
                    .Location = GridEX1.Location
                    .Size = GridEX1.Size
                    .Visible = Not .Visible
                    .UserControlLoad()
                End With

#End Region

        End Select

    End Sub

#End Region

#End Region

#Region " ..:: Designer Variables ::.. "

#End Region

End Class
