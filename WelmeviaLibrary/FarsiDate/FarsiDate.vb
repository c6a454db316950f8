Namespace FarsiDate

    ''' <summary>Persian (Solar Hijri) dates as text "yyyy/mm/dd"; PersianCalendar does the arithmetic.</summary>
    Public Module FarsiDate

        Private ReadOnly PC As New PersianCalendar

#Region " strFarsiDate / Fa_Date "
        ' Today as a Persian date "yyyy/mm/dd".
        Public Function strFarsiDate() As String
            Return Fa_Date(DateTime.Now)
        End Function

        ' A Gregorian date as a Persian date "yyyy/mm/dd".
        Public Function Fa_Date(ByVal MDate_ As Date) As String
            Return PC.GetYear(MDate_).ToString("0000") & "/" & PC.GetMonth(MDate_).ToString("00") & "/" & PC.GetDayOfMonth(MDate_).ToString("00")
        End Function
#End Region

#Region " En_Date "
        ' A Persian date "yyyy/mm/dd" as a Gregorian date; an invalid date throws (the reason is Test_Date's).
        Public Function En_Date(ByVal FDate_ As String) As Date
            Dim Reason_ As String = Test_Date(FDate_)
            If Reason_ <> "" Then Throw New FormatException(Reason_)
            Dim Parts_() As Integer = SplitDate(FDate_)
            Return PC.ToDateTime(Parts_(0), Parts_(1), Parts_(2), 0, 0, 0, 0)
        End Function
#End Region

#Region " Test_Date "
        ' "" when FDate_ is a valid Persian date "yyyy/mm/dd", else the reason in Persian.
        Public Function Test_Date(ByVal FDate_ As String) As String
            Dim Parts_() As Integer = SplitDate(FDate_)
            If Parts_ Is Nothing Then Return "تاریخ باید به صورت سال/ماه/روز (سال چهار رقمی) وارد شود"
            Dim Year_ As Integer = Parts_(0), Month_ As Integer = Parts_(1), Day_ As Integer = Parts_(2)
            If Year_ < 1000 OrElse Year_ > 9377 Then Return "سال وارد شده صحیح نمی باشد"
            If Month_ < 1 OrElse Month_ > 12 Then Return "ماه وارد شده صحیح نمی باشد"
            If Day_ < 1 OrElse Day_ > PC.GetDaysInMonth(Year_, Month_) Then Return "روز وارد شده صحیح نمی باشد"
            Return ""
        End Function

        ' Year, month and day of "yyyy/m/d" (a four-digit year; Persian or Latin digits); Nothing when it is not in that form.
        Private Function SplitDate(ByVal FDate_ As String) As Integer()
            If FDate_ Is Nothing Then Return Nothing
            Dim Text_ As New StringBuilder
            For Each c As Char In FDate_.Trim
                If c >= ChrW(&H6F0) AndAlso c <= ChrW(&H6F9) Then
                    Text_.Append(ChrW(AscW(c) - &H6F0 + AscW("0"c)))
                ElseIf c >= ChrW(&H660) AndAlso c <= ChrW(&H669) Then
                    Text_.Append(ChrW(AscW(c) - &H660 + AscW("0"c)))
                Else
                    Text_.Append(c)
                End If
            Next
            Dim Items_() As String = Text_.ToString.Split("/"c)
            If Items_.Length <> 3 Then Return Nothing
            Dim Result_(2) As Integer
            For i As Integer = 0 To 2
                Dim Item_ As String = Items_(i)
                If Item_ = "" OrElse If(i = 0, Item_.Length <> 4, Item_.Length > 2) Then Return Nothing
                For Each c As Char In Item_
                    If Not Char.IsDigit(c) OrElse c > "9"c Then Return Nothing
                Next
                Result_(i) = Integer.Parse(Item_, CultureInfo.InvariantCulture)
            Next
            Return Result_
        End Function
#End Region

    End Module

End Namespace
