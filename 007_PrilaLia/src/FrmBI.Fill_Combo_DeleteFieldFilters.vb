' Loads field captions into three combo boxes and strips a named field from eight basic and
' advanced filter tables, all held as form-level DataTables and controls. Each fill method
' rebuilds its combo from its matching table, selects the last caption and shows the surrounding
' panel only when at least one caption was added. Each delete method scans its table, deletes the
' first row whose FieldName equals the argument, commits with AcceptChanges and rescans until a
' full pass finds no match, so every matching row is removed.
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports Janus.Windows.GridEX
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Math

Partial Public Class FrmBI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the data-field combo from dtColumns_Data, one caption per row in row order, so
    ''' combo index i lines up with table row i.
    ''' </summary>
    Private Sub Fill_Combo_cbodtColumns_Data()
        ' Hidden before the rebuild so that an empty table leaves the panel hidden, since only the
        ' non-empty branch shows it again.
        PanelEx_dtColumns_Data.Visible = False
        ' Cleared first so that calling this again replaces the list instead of appending
        ' duplicate captions.
        cbo_dtColumns_Data.Items.Clear()
        For i As Integer = 0 To dtColumns_Data.Rows.Count - 1
            Dim FA As String = GetStringValue(dtColumns_Data.Rows(i).Item("FieldCaption"), "")
            cbo_dtColumns_Data.Items.Add(FA)
        Next
        If cbo_dtColumns_Data.Items.Count > 0 Then
            ' Selects the last caption added, e.g. with 3 rows the SelectedIndex becomes 2,
            ' pointing at the final row of the table.
            cbo_dtColumns_Data.SelectedIndex = cbo_dtColumns_Data.Items.Count - 1
            PanelEx_dtColumns_Data.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Same rebuild as the data-field combo, but reads dtColumns_Columns and drives
    ''' cbo_dtColumns_Columns and its panel.
    ''' </summary>
    Private Sub Fill_Combo_cbodtColumns_Columns()
        PanelEx_dtColumns_Columns.Visible = False
        cbo_dtColumns_Columns.Items.Clear()
        For i As Integer = 0 To dtColumns_Columns.Rows.Count - 1
            Dim FA As String = GetStringValue(dtColumns_Columns.Rows(i).Item("FieldCaption"), "")
            cbo_dtColumns_Columns.Items.Add(FA)
        Next
        If cbo_dtColumns_Columns.Items.Count > 0 Then
            ' With no rows this branch is skipped, so the combo stays empty with no selection and
            ' its panel stays hidden.
            cbo_dtColumns_Columns.SelectedIndex = cbo_dtColumns_Columns.Items.Count - 1
            PanelEx_dtColumns_Columns.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Same rebuild again for the filter-field combo, reading dtColumns_Filter.
    ''' </summary>
    Private Sub Fill_Combo_cbodtColumns_Filter()
        PanelEx_dtColumns_Filter.Visible = False
        cbo_dtColumns_Filter.Items.Clear()
        For i As Integer = 0 To dtColumns_Filter.Rows.Count - 1
            Dim FA As String = GetStringValue(dtColumns_Filter.Rows(i).Item("FieldCaption"), "")
            cbo_dtColumns_Filter.Items.Add(FA)
        Next
        If cbo_dtColumns_Filter.Items.Count > 0 Then
            cbo_dtColumns_Filter.SelectedIndex = cbo_dtColumns_Filter.Items.Count - 1
            PanelEx_dtColumns_Filter.Visible = True
        End If
    End Sub

#Region " Delete Field From All BasicFilters "
    ''' <summary>
    ''' Deletes one matching row per pass and restarts, because AcceptChanges drops the deleted row
    ''' and shifts later rows down while the For bound was fixed when the loop began. Example with
    ''' FieldName A, B, A and argument A: pass one deletes row 0, leaving B, A; pass two deletes row
    ''' 1, leaving B; pass three matches nothing, b stays False and the loop ends. AcceptChanges
    ''' also commits every other pending change in the table.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Rows_BasicFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Rows_BasicFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Rows_BasicFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Rows_BasicFilter.Rows(i).Delete()
1060:               dtColumns_Rows_BasicFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
    ''' <summary>
    ''' Same restart-after-each-delete removal, applied to dtColumns_Columns_BasicFilter; an empty
    ''' table or no match ends after one pass.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Columns_BasicFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Columns_BasicFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Columns_BasicFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Columns_BasicFilter.Rows(i).Delete()
1060:               dtColumns_Columns_BasicFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
    ''' <summary>
    ''' Same removal for dtColumns_Data_BasicFilter; the comparison is exact string equality on
    ''' FieldName.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Data_BasicFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Data_BasicFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Data_BasicFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Data_BasicFilter.Rows(i).Delete()
1060:               dtColumns_Data_BasicFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
    ''' <summary>
    ''' Same removal for dtColumns_Filter_BasicFilter.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Filter_BasicFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Filter_BasicFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Filter_BasicFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Filter_BasicFilter.Rows(i).Delete()
1060:               dtColumns_Filter_BasicFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
#End Region

#Region " Delete Field From All AdvancedFilters "
    ''' <summary>
    ''' Advanced-filter counterpart of the basic-filter removal, run on
    ''' dtColumns_Rows_AdvancedFilter with the same rescan until a pass deletes nothing.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Rows_AdvancedFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Rows_AdvancedFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Rows_AdvancedFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Rows_AdvancedFilter.Rows(i).Delete()
1060:               dtColumns_Rows_AdvancedFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
    ''' <summary>
    ''' Same removal for dtColumns_Columns_AdvancedFilter.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Columns_AdvancedFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Columns_AdvancedFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Columns_AdvancedFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Columns_AdvancedFilter.Rows(i).Delete()
1060:               dtColumns_Columns_AdvancedFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
    ''' <summary>
    ''' Same removal for dtColumns_Data_AdvancedFilter.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Data_AdvancedFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Data_AdvancedFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Data_AdvancedFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Data_AdvancedFilter.Rows(i).Delete()
1060:               dtColumns_Data_AdvancedFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
    ''' <summary>
    ''' Same removal for dtColumns_Filter_AdvancedFilter; each call costs up to one full scan per
    ''' deleted row plus a final scan.
    ''' </summary>
    Private Sub Delete_FiledFilters_From_dtColumns_Filter_AdvancedFilter(ByVal FieldName_ As String)
1000:   Dim b As Boolean = True
1010:   While b = True
1020:       b = False
1030:       For i As Integer = 0 To dtColumns_Filter_AdvancedFilter.Rows.Count - 1
1040:           If GetStringValue(dtColumns_Filter_AdvancedFilter.Rows(i).Item("FieldName"), "") = FieldName_ Then
1050:               dtColumns_Filter_AdvancedFilter.Rows(i).Delete()
1060:               dtColumns_Filter_AdvancedFilter.AcceptChanges()
1070:               b = True
1080:               Exit For
1090:           End If
1100:       Next
1110:   End While
    End Sub
#End Region

End Class
