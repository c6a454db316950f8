''' <summary>
''' A bar chart of DataTable_: a bar for each row, its length the value of the numeric column chosen (cboValue), its
''' title the value of the column chosen in cboLabel.
''' </summary>
Public Class FrmChart

    Public DataTable_ As DataTable

    ''' <summary>
    ''' Each row of DataTable_ gets a 24-pixel band. Paint sets the band's top from this value, and
    ''' the selection handler uses it to size the scroll area.
    ''' </summary>
    Private Const RowHeight_ As Integer = 24
    ''' <summary>
    ''' Width in pixels kept free at the panel's right edge for the titles. The bars and their
    ''' numbers share the rest of the width.
    ''' </summary>
    Private Const LabelWidth_ As Integer = 160

    Private Sub FrmChart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Every column can be a title. Only columns of a numeric type can be chosen as the
            ' value.
            For Each Col_ As DataColumn In DataTable_.Columns
                cboLabel.Items.Add(Col_.ColumnName)
                If IsNumericColumn(Col_) Then cboValue.Items.Add(Col_.ColumnName)
            Next
            ' With no numeric column, the lists are left without a selection, so Paint returns at
            ' its first check and the panel stays empty.
            If cboValue.Items.Count = 0 Then
                WelmeviaLibrary.Msg.Err("ستون عددی برای نمایش نمودار وجود ندارد", "خطا")
                Exit Try
            End If
            ' The title is the first column that is not a number, the value the first that is.
            Dim LabelIndex_ As Integer = 0
            ' If every column is numeric, no column matches, LabelIndex_ stays 0, and the first
            ' column serves as the title.
            For i As Integer = 0 To DataTable_.Columns.Count - 1
                If Not IsNumericColumn(DataTable_.Columns(i)) Then
                    LabelIndex_ = i
                    Exit For
                End If
            Next
            ' Each assignment raises SelectedIndexChanged, which sizes the scroll area and
            ' repaints.
            cboLabel.SelectedIndex = LabelIndex_
            cboValue.SelectedIndex = 0
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub FrmChart_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub cbo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboLabel.SelectedIndexChanged, cboValue.SelectedIndexChanged
        ' Height is rows × 24 + 20. For example, 50 rows gives 1220 pixels, and any rows below the
        ' panel are reached by scrolling. A width of 0 asks for no horizontal scrolling.
        PanelChart.AutoScrollMinSize = New Size(0, DataTable_.Rows.Count * RowHeight_ + 20)
        PanelChart.Invalidate()
    End Sub

    ''' <summary>
    ''' Bar lengths depend on ClientSize.Width, so a resize has to redraw.
    ''' </summary>
    Private Sub PanelChart_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanelChart.Resize
        PanelChart.Invalidate()
    End Sub

    ''' <summary>The bars run leftwards from the titles on the right, scaled to the largest value.</summary>
    Private Sub PanelChart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanelChart.Paint
        If (cboLabel.SelectedIndex < 0) OrElse (cboValue.SelectedIndex < 0) Then Exit Sub
        Dim LabelCol_ As String = CStr(cboLabel.SelectedItem)
        Dim ValueCol_ As String = CStr(cboValue.SelectedItem)
        Dim Values_ As Decimal() = DataTable_.Rows.Cast(Of DataRow).Select(Function(r) WelmeviaLibrary.WelmeviaValidation.GetNumericValue(r(ValueCol_), 0)).ToArray
        ' The scale uses the largest absolute value, so negative bars share it. For values 50 and
        ' -200, Max_ is 200: -200 takes the whole bar space and 50 a quarter.
        Dim Max_ As Decimal = 0
        For Each v As Decimal In Values_
            Max_ = Math.Max(Max_, Math.Abs(v))
        Next
        ' When every value is 0, Max_ = 1 prevents a division by zero, and every bar gets length
        ' 0.
        If Max_ = 0 Then Max_ = 1
        Dim Width_ As Integer = PanelChart.ClientSize.Width
        ' Space left for bars after the titles and 100 pixels for the number text, never less than
        ' 10. For example, a width of 800 gives 800 - 160 - 100 = 540.
        Dim BarSpace_ As Single = Math.Max(10, Width_ - LabelWidth_ - 100)
        Dim Format_ As New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
        For i As Integer = 0 To Values_.Length - 1
            ' AutoScrollPosition.Y is zero or negative, so scrolling down moves every row up by
            ' the scrolled amount.
            Dim Y_ As Integer = 10 + i * RowHeight_ + PanelChart.AutoScrollPosition.Y
            Dim Title_ As String = WelmeviaLibrary.WelmeviaValidation.GetStringValue(DataTable_.Rows(i)(LabelCol_), "")
            e.Graphics.DrawString(Title_, Me.Font, Brushes.Black, New RectangleF(Width_ - LabelWidth_, Y_, LabelWidth_ - 5, RowHeight_), Format_)
            ' Continuing the example, 50 / 200 × 540 = 135 pixels.
            Dim Length_ As Single = CSng(Math.Abs(Values_(i)) / Max_) * BarSpace_
            ' The bar ends 5 pixels left of the title area and grows leftward. It is inset 3
            ' pixels at the top and bottom of the band.
            Dim Bar_ As New RectangleF(Width_ - LabelWidth_ - 5 - Length_, Y_ + 3, Length_, RowHeight_ - 6)
            e.Graphics.FillRectangle(If(Values_(i) < 0, Brushes.IndianRed, Brushes.SteelBlue), Bar_)
            ' The number fills the space from the panel's left edge to 3 pixels before the bar.
            ' With Far alignment it sits right beside the bar. N0 shows no decimals and groups the
            ' thousands.
            e.Graphics.DrawString(Values_(i).ToString("N0"), Me.Font, Brushes.Black, New RectangleF(0, Y_, Bar_.Left - 3, RowHeight_), Format_)
        Next
    End Sub

    ''' <summary>
    ''' Types are tested by TypeCode. Strings, dates and booleans fall through to False, so those
    ''' columns can only be titles.
    ''' </summary>
    Private Shared Function IsNumericColumn(ByVal Col_ As DataColumn) As Boolean
        Select Case Type.GetTypeCode(Col_.DataType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
        End Select
        Return False
    End Function

End Class
