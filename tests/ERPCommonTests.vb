Imports Xunit
Imports ERPCommon = ERP_Common.Common.Common

' 004: the rules of ERP_Common that the programs' jobs rest on.
Public Class ERPCommonTests

    <Fact>
    Public Sub AddMonthClampsToPersianMonthEnds()
        ' 003 takes the next interest date as AddMonth(last paid, 1).
        Assert.Equal("1402/02/15", ERPCommon.AddMonth("1402/01/15", 1))
        Assert.Equal("1402/07/30", ERPCommon.AddMonth("1402/06/31", 1))     ' month 7 has 30 days
        Assert.Equal("1403/01/29", ERPCommon.AddMonth("1402/12/29", 1))     ' over the year end
        ' Thirteen months from 1402/11 crosses one year end and lands in month 12, whose end
        ' clamps the 30th to the 29th.
        Assert.Equal("1403/12/29", ERPCommon.AddMonth("1402/11/30", 13))
        Assert.Equal("1402/05/31", ERPCommon.AddMonth("1402/05/31", 0))
        ' Invalid input gives the empty string rather than an exception.
        Assert.Equal("", ERPCommon.AddMonth("1402/13/01", 1))               ' not a date
    End Sub

    <Fact>
    Public Sub IsMobileNumberValidWantsElevenDigitsFrom09()
        Assert.True(ERPCommon.IsMobileNumberValid("09121234567"))
        ' Surrounding spaces are trimmed before the check; the failing cases below are ten digits,
        ' a wrong prefix and a non-digit.
        Assert.True(ERPCommon.IsMobileNumberValid(" 09121234567 "))
        Assert.False(ERPCommon.IsMobileNumberValid("9121234567"))
        Assert.False(ERPCommon.IsMobileNumberValid("08121234567"))
        Assert.False(ERPCommon.IsMobileNumberValid("0912123456x"))
    End Sub

    <Fact>
    Public Sub GetRowCodeSortPadsWithZeros()
        Assert.Equal("0000000042", ERPCommon.GetRowCodeSort("42", 10))
        ' A code already longer than the width comes back unchanged, not cut.
        Assert.Equal("123456", ERPCommon.GetRowCodeSort("123456", 5))
    End Sub

    <Fact>
    Public Sub NationalCodeCheckDigit()
        Assert.True(ERPCommon.Is_NationalCode_Valid("0013542419", False))
        ' Changing only the last digit breaks the check digit.
        Assert.False(ERPCommon.Is_NationalCode_Valid("0013542418", False))
        ' A code of one repeated digit is rejected.
        Assert.False(ERPCommon.Is_NationalCode_Valid("1111111111", False))
        ' A code made by Create_Fake_NationalCode must pass the same validation.
        Assert.True(ERPCommon.Is_NationalCode_Valid(ERPCommon.Create_Fake_NationalCode("7"), False))
    End Sub

    <Fact>
    Public Sub PersianTextBecomesIranSystemBytes()
        ' علی and محمد as the insurance DBF files hold them: shaped and in visual order.
        Assert.Equal(New Byte() {&HFC, &HF3, &HE4}, ERPCommon.WindowsPersian_To_DosPersian_IranSystem("علی"))
        Assert.Equal(New Byte() {&HA2, &HF5, &H9F, &HF5}, ERPCommon.WindowsPersian_To_DosPersian_IranSystem("محمد"))
    End Sub

    <Fact>
    Public Sub AppErrorsIsAnErrorOnlyWithADescription()
        Dim e As New ERP_Common.AppErrors
        e.ErrNumber = "5"
        e.ErrRutine = "X.Insert_"
        Assert.False(e.IsErr)
        e.ErrDesc = "  "
        ' A description of only spaces still counts as none.
        Assert.False(e.IsErr)
        e.ErrDesc = "خطا"
        Assert.True(e.IsErr)
        e.ClearErr()
        Assert.False(e.IsErr)
        ' ClearErr empties the number, the description and the routine.
        Assert.Equal("", e.ErrNumber & e.ErrDesc & e.ErrRutine)
        e.MsgErr()                                  ' nothing to show: no message box
    End Sub

End Class
