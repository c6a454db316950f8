' Shows the candidate values in dtFilter in GridEX1 and pre-checks each row whose value is already
' saved as a basic filter for the field currently picked on the owning FrmBI. That form's
' Current_BasicFilter_DataTabale_ chooses which of four field lists, combo boxes and saved-filter
' tables are consulted. CalledForm_ and dtFilter must be assigned before UserControlLoad, which is
' the only public way to run the fill. The OK and Exit buttons do no work here and only re-raise
' events for the owner.
Imports PrilaLia.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Public Class ucBI_BasicFiltering
    ''' <summary>
    ''' Each grid row's FilterValue cell is read, so this table needs a column of that name.
    ''' </summary>
    Public dtFilter As New DataTable
    ''' <summary>
    ''' Read for the active table choice, the combo selections and the saved-filter tables, so it
    ''' must be set before UserControlLoad.
    ''' </summary>
    Public CalledForm_ As FrmBI
    Public Event btnOK__Click()
    Public Event btnExit__Click()
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        RaiseEvent btnOK__Click()

    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        RaiseEvent btnExit__Click()

    End Sub
    ''' <summary>
    ''' Status_ stays False unless the loop completes, so any exception reaches the single Msg.Err
    ''' call after the Try.
    ''' </summary>
    Private Sub SHOW_INFO_()
        Dim Status_ As Boolean = False
        LastErrorDesc_ = ""
        Try
            ' Binding comes first so that RowCount and GetRow reflect the rows of dtFilter.
            GridEX1.DataSource = dtFilter
            Dim Current_BasicFilter_DataTabale_Value_ As String
            Dim LookupFile_FiledName_ As String
            Dim FilterFile_FiledName_ As String
            Dim DataFile_FiledName_ As String
            Dim ColumnsHeader_FieldName_ As String
            Dim Expression_ As String
            For i As Integer = 0 To GridEX1.RowCount - 1
                ' A null cell becomes an empty string through the default argument.
                Current_BasicFilter_DataTabale_Value_ = GetStringValue(GridEX1.GetRow(i).Cells.Item("FilterValue").Value, "")


                ' Each branch reads FieldName from the row at its combo's SelectedIndex. An index
                ' of -1 throws, which ends the loop and leaves later rows unchecked.
                Select Case CalledForm_.Current_BasicFilter_DataTabale_
                    Case FrmBI.Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_سطر
                        LookupFile_FiledName_ = GetStringValue(CalledForm_.dtColumns_Rows.Rows(CalledForm_.cbo_dtColumns_Rows.SelectedIndex).Item("FieldName"), "")
                        ' Single quotes are doubled for DataTable.Select. For example, value
                        ' O'Neil and field City give (FilterValue = 'O''Neil') AND (FieldName =
                        ' 'City').
                        Expression_ = "(FilterValue = '" & Current_BasicFilter_DataTabale_Value_.Replace("'", "''") & "') AND (FieldName = '" & LookupFile_FiledName_.Replace("'", "''") & "') "
                        If CalledForm_.dtColumns_Rows_BasicFilter.Select(Expression_).Count > 0 Then
                            ' Rows are only ever set to Checked and never cleared, so existing
                            ' check marks stay.
                            GridEX1.GetRow(i).CheckState = Janus.Windows.GridEX.RowCheckState.Checked
                        End If
                    Case FrmBI.Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_داده
                        DataFile_FiledName_ = GetStringValue(CalledForm_.dtColumns_Data.Rows(CalledForm_.cbo_dtColumns_Data.SelectedIndex).Item("FieldName"), "")
                        Expression_ = "(FilterValue = '" & Current_BasicFilter_DataTabale_Value_.Replace("'", "''") & "') AND (FieldName = '" & DataFile_FiledName_.Replace("'", "''") & "') "
                        If CalledForm_.dtColumns_Data_BasicFilter.Select(Expression_).Count > 0 Then
                            GridEX1.GetRow(i).CheckState = Janus.Windows.GridEX.RowCheckState.Checked
                        End If
                    ' Same match as above, against the saved filters of the column field list.
                    Case FrmBI.Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_ستون
                        ColumnsHeader_FieldName_ = GetStringValue(CalledForm_.dtColumns_Columns.Rows(CalledForm_.cbo_dtColumns_Columns.SelectedIndex).Item("FieldName"), "")
                        Expression_ = "(FilterValue = '" & Current_BasicFilter_DataTabale_Value_.Replace("'", "''") & "') AND (FieldName = '" & ColumnsHeader_FieldName_.Replace("'", "''") & "') "
                        If CalledForm_.dtColumns_Columns_BasicFilter.Select(Expression_).Count > 0 Then
                            GridEX1.GetRow(i).CheckState = Janus.Windows.GridEX.RowCheckState.Checked
                        End If
                    ' Same match, against the saved filters of the filter field list.
                    Case FrmBI.Current_BasicFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر
                        FilterFile_FiledName_ = GetStringValue(CalledForm_.dtColumns_Filter.Rows(CalledForm_.cbo_dtColumns_Filter.SelectedIndex).Item("FieldName"), "")
                        Expression_ = "(FilterValue = '" & Current_BasicFilter_DataTabale_Value_.Replace("'", "''") & "') AND (FieldName = '" & FilterFile_FiledName_.Replace("'", "''") & "') "
                        If CalledForm_.dtColumns_Filter_BasicFilter.Select(Expression_).Count > 0 Then
                            GridEX1.GetRow(i).CheckState = Janus.Windows.GridEX.RowCheckState.Checked
                        End If
                End Select

            Next

            Status_ = True
        Catch ex As Exception
            ' The message goes to the shared LastErrorDesc_, which was cleared at the start of
            ' this method.
            LastErrorDesc_ = ex.Message
        End Try
        If Not Status_ Then
            Msg.Err(LastErrorDesc_, "خطا")
        End If
    End Sub

    ''' <summary>
    ''' The owner calls this once CalledForm_ and dtFilter are set.
    ''' </summary>
    Public Sub UserControlLoad()
        SHOW_INFO_()
    End Sub
End Class
