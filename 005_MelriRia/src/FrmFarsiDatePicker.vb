''' <summary>
''' A month of Persian dates (weeks from Saturday, right to left); clicking a day closes it with OK and SelectedDate.
''' </summary>
Public Class FrmFarsiDatePicker

    ''' <summary>
    ''' Converts between the DateTime that En_Date returns and the Persian year, month and day
    ''' shown.
    ''' </summary>
    Private ReadOnly PC_ As New Globalization.PersianCalendar
    ''' <summary>
    ''' Holds 42 buttons added row by row in Load, so index k is (Row_ - 1) × 7 + Col_. ShowMonth
    ''' numbers them by that index.
    ''' </summary>
    Private ReadOnly DayButtons_ As New List(Of Button)
    Private Shared ReadOnly MonthNames_ As String() = {"فروردین", "اردیبهشت", "خرداد", "تیر", "مرداد", "شهریور", "مهر", "آبان", "آذر", "دی", "بهمن", "اسفند"}
    Private Shared ReadOnly DayNames_ As String() = {"ش", "ی", "د", "س", "چ", "پ", "ج"}
    ''' <summary>
    ''' Year_ stays 0 until SelectedDate is set. Load uses this to tell that no date was given.
    ''' </summary>
    Private Year_ As Integer
    Private Month_ As Integer

#Region "Properties"
    Private SelectedDate_ As String = ""
    ''' <summary>The date picked, "yyyy/mm/dd"; set before the form is shown, its month is shown first.</summary>
    Public Property SelectedDate() As String
        Get
            Return SelectedDate_
        End Get
        Set(ByVal value As String)
            SelectedDate_ = value
            ' Only the year and month are kept for display. The day is matched later by comparing
            ' text with SelectedDate_.
            Dim Date_ As Date = WelmeviaLibrary.FarsiDate.En_Date(value)
            Year_ = PC_.GetYear(Date_)
            Month_ = PC_.GetMonth(Date_)
        End Set
    End Property
#End Region

#Region "Events"
    Private Sub FrmFarsiDatePicker_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' No date was given, so the month of today's Persian date is shown.
        If Year_ = 0 Then Me.SelectedDate = WelmeviaLibrary.FarsiDate.strFarsiDate()
        For i As Integer = 0 To 6
            Me.tblDays.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0! / 7))
            ' Row 0 holds the day names and rows 1 to 6 the buttons, so there are seven rows of
            ' equal height.
            Me.tblDays.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0! / 7))
            ' Saturday stands in the right-most column.
            Me.tblDays.Controls.Add(New Label With {.Text = DayNames_(i), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}, 6 - i, 0)
        Next
        For Row_ As Integer = 1 To 6
            For Col_ As Integer = 0 To 6
                Dim btn As New Button With {.Dock = DockStyle.Fill, .Margin = New Padding(1), .FlatStyle = FlatStyle.Flat}
                AddHandler btn.Click, AddressOf Day_Click
                DayButtons_.Add(btn)
                ' 6 - Col_ puts column 0, Saturday, in the right-most cell, under its name.
                Me.tblDays.Controls.Add(btn, 6 - Col_, Row_)
            Next
        Next
        Call ShowMonth()
    End Sub

    Private Sub FrmFarsiDatePicker_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub btnPrevMonth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevMonth.Click
        Month_ -= 1
        If Month_ < 1 Then
            Month_ = 12
            Year_ -= 1
        End If
        Call ShowMonth()
    End Sub

    Private Sub btnNextMonth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextMonth.Click
        Month_ += 1
        If Month_ > 12 Then
            Month_ = 1
            Year_ += 1
        End If
        Call ShowMonth()
    End Sub

    Private Sub Day_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The day comes from the Tag that ShowMonth gave the button. For example, the result is
        ' 1402/07/05. Setting DialogResult closes a modal form.
        SelectedDate_ = Year_.ToString("0000") & "/" & Month_.ToString("00") & "/" & CInt(DirectCast(sender, Control).Tag).ToString("00")
        Me.DialogResult = DialogResult.OK
    End Sub
#End Region

    ''' <summary>Numbers the day buttons for Month_ of Year_; the first day falls under its weekday.</summary>
    Private Sub ShowMonth()
        Try
            Me.lblMonth.Text = MonthNames_(Month_ - 1) & " " & Year_.ToString
            ' DayOfWeek counts from Sunday = 0. Adding 1 mod 7 makes Saturday 0 and Friday 6,
            ' which is the number of blank cells before day 1. A month starting on Tuesday (2)
            ' gets Offset_ 3.
            Dim Offset_ As Integer = (CInt(PC_.ToDateTime(Year_, Month_, 1, 0, 0, 0, 0).DayOfWeek) + 1) Mod 7
            Dim Days_ As Integer = PC_.GetDaysInMonth(Year_, Month_)
            ' 42 cells are enough: at most 6 blanks plus 31 days is 37.
            For k As Integer = 0 To DayButtons_.Count - 1
                Dim Day_ As Integer = k - Offset_ + 1
                With DayButtons_(k)
                    ' Cells outside the month are hidden, so only days 1 to Days_ can be clicked.
                    .Visible = (Day_ >= 1) AndAlso (Day_ <= Days_)
                    .Tag = Day_
                    .Text = Day_.ToString
                    ' The highlight appears only if SelectedDate_ has the same zero-padded
                    ' "yyyy/mm/dd" form.
                    .BackColor = If(Year_.ToString("0000") & "/" & Month_.ToString("00") & "/" & Day_.ToString("00") = SelectedDate_, SystemColors.Highlight, SystemColors.Window)
                End With
            Next
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

End Class
