' Shows and edits the advanced filter for one field inside the host FrmBI form. The host sets
' CalledForm_ and FilterFieldName, then calls UserControlLoad, which resets the inputs. If the
' host's matching advanced-filter table already holds a row for the field selected in the host's
' combo, the load then fills in that row's condition type and two values. The OK and Exit buttons
' only raise events, so the host must read and store the inputs itself.
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Public Class ucBI_AdvancedFiltering

    ''' <summary>
    ''' Host form. It must be set before UserControlLoad, because SHOW_INFO_ reads the host's
    ''' current table choice, combos and tables. If it is left as Nothing, the load throws and the
    ''' error message is shown.
    ''' </summary>
    Public CalledForm_ As FrmBI

    Private FilterFieldName_ As String = ""
    Public Property FilterFieldName() As String
        Get
            Return FilterFieldName_
        End Get
        Set(ByVal value As String)
            FilterFieldName_ = value
        End Set
    End Property

    ''' <summary>
    ''' Raised without saving anything; the host's handler reads cboConditionType and the two value
    ''' boxes.
    ''' </summary>
    Public Event btnOK__Click()
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        RaiseEvent btnOK__Click()
    End Sub

    Public Event btnExit__Click()
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        RaiseEvent btnExit__Click()
    End Sub


    ''' <summary>
    ''' Each Case repeats the same steps for one pair of host tables. The field name comes from the
    ''' row at the host combo's SelectedIndex, and the saved filter is matched by FieldName in the
    ''' paired advanced-filter table.
    ''' </summary>
    Private Sub SHOW_INFO_()

        ' IsErr becomes True only when the Try block runs to its end, so the error box appears
        ' only when an exception left it False.
        Dim IsErr As Boolean = False
        LastErrorDesc_ = ""
        Try


            ' Defaults that stay on screen when the field has no saved filter.
            cboConditionType.SelectedIndex = 0
            txtFilterValue_1.Text = ""
            txtFilterValue_2.Text = ""
            Me.lblFieldName.Text = Me.FilterFieldName_


            ' A value outside the four cases leaves the defaults in place and is not treated as an
            ' error.
            Select Case Me.CalledForm_.Current_AdvancedFilter_DataTabale_

                Case FrmBI.Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_سطر

                    ' If the host combo has no selection, its index is -1, so Rows throws and the
                    ' error message is shown.
                    Dim CurrentFieldName As String = GetStringValue(CalledForm_.dtColumns_Rows.Rows(CalledForm_.cbo_dtColumns_Rows.SelectedIndex).Item("FieldName"), "")
                    ' Quotes are doubled for DataTable.Select, so O'Brien becomes FieldName =
                    ' 'O''Brien'.
                    Dim FilterValue As String = " FieldName = '" & Replace(CurrentFieldName, "'", "''") & "' "

                    If Me.CalledForm_.dtColumns_Rows_AdvancedFilter.Select(FilterValue).Count > 0 Then

                        ' If more than one row matches, only the first is used.
                        Dim FieldRow As DataRow = Me.CalledForm_.dtColumns_Rows_AdvancedFilter.Select(FilterValue)(0)
                        ' The index is set before the values, so the change handler, which clears
                        ' the second box for most condition types, runs before the stored values
                        ' are written.
                        Me.cboConditionType.SelectedIndex = CInt(GetNumericValue(FieldRow("ConditionType"), 0))
                        Me.txtFilterValue_1.Text = GetStringValue(FieldRow("FilterValue1"), "")
                        Me.txtFilterValue_2.Text = GetStringValue(FieldRow("FilterValue2"), "")

                    End If

                Case FrmBI.Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_داده

                    Dim CurrentFieldName As String = GetStringValue(CalledForm_.dtColumns_Data.Rows(CalledForm_.cbo_dtColumns_Data.SelectedIndex).Item("FieldName"), "")
                    Dim FilterValue As String = " FieldName = '" & Replace(CurrentFieldName, "'", "''") & "' "

                    If Me.CalledForm_.dtColumns_Data_AdvancedFilter.Select(FilterValue).Count > 0 Then

                        Dim FieldRow As DataRow = Me.CalledForm_.dtColumns_Data_AdvancedFilter.Select(FilterValue)(0)
                        Me.cboConditionType.SelectedIndex = CInt(GetNumericValue(FieldRow("ConditionType"), 0))
                        Me.txtFilterValue_1.Text = GetStringValue(FieldRow("FilterValue1"), "")
                        Me.txtFilterValue_2.Text = GetStringValue(FieldRow("FilterValue2"), "")

                    End If

                Case FrmBI.Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_ستون

                    Dim CurrentFieldName As String = GetStringValue(CalledForm_.dtColumns_Columns.Rows(CalledForm_.cbo_dtColumns_Columns.SelectedIndex).Item("FieldName"), "")
                    Dim FilterValue As String = " FieldName = '" & Replace(CurrentFieldName, "'", "''") & "' "

                    If Me.CalledForm_.dtColumns_Columns_AdvancedFilter.Select(FilterValue).Count > 0 Then

                        Dim FieldRow As DataRow = Me.CalledForm_.dtColumns_Columns_AdvancedFilter.Select(FilterValue)(0)
                        Me.cboConditionType.SelectedIndex = CInt(GetNumericValue(FieldRow("ConditionType"), 0))
                        Me.txtFilterValue_1.Text = GetStringValue(FieldRow("FilterValue1"), "")
                        Me.txtFilterValue_2.Text = GetStringValue(FieldRow("FilterValue2"), "")

                    End If


                Case FrmBI.Current_AdvancedFilter_DataTabale.دیتاتیبل_فیلدهای_فیلتر

                    Dim CurrentFieldName As String = GetStringValue(CalledForm_.dtColumns_Filter.Rows(CalledForm_.cbo_dtColumns_Filter.SelectedIndex).Item("FieldName"), "")
                    Dim FilterValue As String = " FieldName = '" & Replace(CurrentFieldName, "'", "''") & "' "

                    If Me.CalledForm_.dtColumns_Filter_AdvancedFilter.Select(FilterValue).Count > 0 Then

                        Dim FieldRow As DataRow = Me.CalledForm_.dtColumns_Filter_AdvancedFilter.Select(FilterValue)(0)
                        Me.cboConditionType.SelectedIndex = CInt(GetNumericValue(FieldRow("ConditionType"), 0))
                        Me.txtFilterValue_1.Text = GetStringValue(FieldRow("FilterValue1"), "")
                        Me.txtFilterValue_2.Text = GetStringValue(FieldRow("FilterValue2"), "")

                    End If


            End Select

            IsErr = True

        Catch ex As Exception
            LastErrorDesc_ = ex.Message
        End Try

        If IsErr = False Then Msg.Err(LastErrorDesc_, "خطا")

    End Sub

    Public Sub UserControlLoad()
        SHOW_INFO_()
    End Sub

    ''' <summary>
    ''' Only index 4 shows the second value. Indexes 0 to 3, 5 and 6 hide it and clear its text, and
    ''' any other index hides it but keeps its text.
    ''' </summary>
    Private Sub cboConditionType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboConditionType.SelectedIndexChanged

        Me.lblFilterValue_2.Visible = False
        Me.txtFilterValue_2.Visible = False

        Select Case Me.cboConditionType.SelectedIndex

            Case 0, 1, 2, 3, 5, 6
                Me.txtFilterValue_2.Text = ""

            Case 4
                Me.lblFilterValue_2.Visible = True
                Me.txtFilterValue_2.Visible = True

        End Select


    End Sub

End Class
