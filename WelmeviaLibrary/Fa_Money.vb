''' <summary>An amount in Persian words (for the amount "in letters" of cheques and documents).</summary>
Public Class Fa_Money

    ''' <summary>
    ''' Indexed by the digit itself; index 0 is "" because a zero adds no word.
    ''' </summary>
    Private Shared ReadOnly Ones_() As String = {"", "یک", "دو", "سه", "چهار", "پنج", "شش", "هفت", "هشت", "نه"}
    ''' <summary>
    ''' Indexed by the number minus 10, so 15 picks index 5.
    ''' </summary>
    Private Shared ReadOnly Teens_() As String = {"ده", "یازده", "دوازده", "سیزده", "چهارده", "پانزده", "شانزده", "هفده", "هجده", "نوزده"}
    ''' <summary>
    ''' Indexes 0 and 1 are empty, because ThreeDigits sends 10 to 19 to Teens_.
    ''' </summary>
    Private Shared ReadOnly Tens_() As String = {"", "", "بیست", "سی", "چهل", "پنجاه", "شصت", "هفتاد", "هشتاد", "نود"}
    Private Shared ReadOnly Hundreds_() As String = {"", "یکصد", "دویست", "سیصد", "چهارصد", "پانصد", "ششصد", "هفتصد", "هشتصد", "نهصد"}
    ''' <summary>
    ''' Indexed by the number of a three-digit group, counted from the right; Decimal's largest
    ''' whole part has 29 digits, which is ten groups, so index 9 is as far as WholeWords can reach.
    ''' </summary>
    Private Shared ReadOnly Scales_() As String = {"", "هزار", "میلیون", "میلیارد", "تریلیون", "کوادریلیون", "کوینتیلیون", "سکستیلیون", "سپتیلیون", "اکتیلیون"}

#Region " Fa_Money "
    ' Value_ is a number as text ("1500000", "1500000.0000", "-25"); "" when it is not a number.
    Public Shared Function Fa_Money(ByVal Value_ As String) As String
        Dim Amount_ As Decimal
        ' NumberStyles.Number with the invariant culture accepts a leading sign, a "." decimal
        ' point and "," thousands separators, so "1,500" reads as 1500.
        If Value_ Is Nothing OrElse Not Decimal.TryParse(Value_.Trim, NumberStyles.Number, CultureInfo.InvariantCulture, Amount_) Then Return ""
        Dim Negative_ As Boolean = Amount_ < 0
        ' The amount is rounded to four decimals, so "2.34567" becomes 2.3457; this is why
        ' FractionName needs nothing beyond ten-thousandths.
        Amount_ = Math.Round(Math.Abs(Amount_), 4)
        Dim Whole_ As Decimal = Decimal.Truncate(Amount_)
        Dim Result_ As String = If(Whole_ = 0, "صفر", WholeWords(Whole_))

        ' The decimal digits come from the text of the rounded amount, with trailing zeros
        ' trimmed. "1500000.0000" therefore has no fraction part, and 2.05 gives "05", which reads
        ' as پنج followed by صدم.
        Dim Fraction_ As String = Amount_.ToString(CultureInfo.InvariantCulture)
        If Fraction_.Contains(".") Then
            Fraction_ = Fraction_.Substring(Fraction_.IndexOf(".") + 1).TrimEnd("0"c)
            If Fraction_ <> "" Then Result_ &= " ممیز " & WholeWords(Decimal.Parse(Fraction_, CultureInfo.InvariantCulture)) & " " & FractionName(Fraction_.Length)
        End If
        If Negative_ Then Result_ = "منفی " & Result_
        Return Result_
    End Function

    ' Words of a whole number > 0, three digits at a time ("یک میلیون و پانصد هزار").
    Private Shared Function WholeWords(ByVal Value_ As Decimal) As String
        Dim Parts_ As New List(Of String)
        Dim Scale_ As Integer = 0
        While Value_ > 0
            ' 1500000 gives the groups 0, 500 and 1 in turn. The zero group is skipped, and each
            ' later group is put in front, which gives "یک میلیون و پانصد هزار".
            Dim Group_ As Integer = CInt(Value_ Mod 1000D)
            If Group_ > 0 Then
                Dim Text_ As String = ThreeDigits(Group_)
                If Scales_(Scale_) <> "" Then Text_ &= " " & Scales_(Scale_)
                Parts_.Insert(0, Text_)
            End If
            Value_ = Decimal.Truncate(Value_ / 1000D)
            Scale_ += 1
        End While
        Return String.Join(" و ", Parts_)
    End Function

    Private Shared Function ThreeDigits(ByVal Value_ As Integer) As String
        Dim Parts_ As New List(Of String)
        ' Worked example: 215 gives دویست for the hundreds, then 15 falls in the teens and gives
        ' پانزده; together they read "دویست و پانزده".
        If Value_ \ 100 > 0 Then Parts_.Add(Hundreds_(Value_ \ 100))
        Dim Rest_ As Integer = Value_ Mod 100
        If Rest_ >= 10 AndAlso Rest_ < 20 Then
            Parts_.Add(Teens_(Rest_ - 10))
        Else
            If Rest_ \ 10 > 0 Then Parts_.Add(Tens_(Rest_ \ 10))
            If Rest_ Mod 10 > 0 Then Parts_.Add(Ones_(Rest_ Mod 10))
        End If
        Return String.Join(" و ", Parts_)
    End Function

    Private Shared Function FractionName(ByVal Digits_ As Integer) As String
        Select Case Digits_
            Case 1 : Return "دهم"
            Case 2 : Return "صدم"
            Case 3 : Return "هزارم"
            ' Only a length of 4 can reach this branch, because of the rounding in Fa_Money.
            Case Else : Return "ده هزارم"   ' the amount is rounded to 4 decimals
        End Select
    End Function
#End Region

End Class
