''' <summary>
''' Supplies per-brand display text from one shared setting. CurrentBrandName defaults to the first
''' brand, and each Get_ function reads it at call time, so a change affects every later call. Each
''' function maps the brand to a fixed string through a Select Case. A value outside the listed
''' members matches no case and returns the initial empty R.
''' </summary>
Public Class BrandInfo
    ' App Info ----------------------------------
    Public Enum BrandName
        راهکار = 1
        alvodex = 2
        تدبیر_حساب = 3
        حسابرس = 4
        افرا_سیستم_البرز = 5
        فرمول = 6
    End Enum
    ''' <summary>
    ''' Because this is a Shared field, one brand applies to the whole application domain at a time.
    ''' </summary>
    Public Shared CurrentBrandName As BrandName = BrandName.راهکار
    Public Shared Function Get_SoftwareName() As String
        Dim R As String = ""
        Select Case CurrentBrandName
            Case BrandName.راهکار
                R = "سیستم یکپارچه سازمانی راهکار"
            Case BrandName.alvodex
                R = "سیستم یکپارچه alvodex"
            Case BrandName.تدبیر_حساب
                R = "سیستم یکپارچه تدبیر حساب"
            Case BrandName.حسابرس
                R = "سیستم یکپارچه حسابرس"
            Case BrandName.افرا_سیستم_البرز
                R = "سیستم یکپارچه افرا"
            Case BrandName.فرمول
                R = "سیستم یکپارچه فرمول"
        End Select
        Return R
    End Function
    Public Shared Function Get_PhoneNumber() As String
        Dim R As String = ""
        Select Case CurrentBrandName
            Case BrandName.راهکار
                ' The first two brands return the same contact number.
                R = "09000000001"
            Case BrandName.alvodex
                R = "09000000001"
            Case BrandName.تدبیر_حساب
                R = "09000000003"
            Case BrandName.حسابرس
                R = "09000000004"
            Case BrandName.افرا_سیستم_البرز
                R = "09000000005"
            Case BrandName.فرمول
                R = "09000000006"
        End Select
        Return R
    End Function
    Public Shared Function Get_WebSite() As String
        Dim R As String = ""
        Select Case CurrentBrandName
            Case BrandName.راهکار
                R = "https://brand-one.example"
            Case BrandName.alvodex
                R = "https://brand-two.example"
            Case BrandName.تدبیر_حساب
                ' Two brands have no web site and return an empty string here, so a caller cannot
                ' tell them apart from an unmatched brand value.
                R = ""
            Case BrandName.حسابرس
                R = "http://brand-four.example"
            Case BrandName.افرا_سیستم_البرز
                R = "http://brand-five.example"
            Case BrandName.فرمول
                R = ""
        End Select
        Return R
    End Function

End Class
