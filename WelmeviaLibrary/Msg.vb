''' <summary>The suite's message boxes (right-to-left) and the Persian text of an SQL Server error.</summary>
Public Class Msg

    Private Const RTL As MsgBoxStyle = MsgBoxStyle.MsgBoxRight Or MsgBoxStyle.MsgBoxRtlReading

#Region " Message boxes "
    Public Shared Sub Err(ByVal Text_ As String, ByVal Caption_ As String)
        MsgBox(Text_, MsgBoxStyle.Critical Or RTL, Caption_)
    End Sub

    Public Shared Sub Info(ByVal Text_ As String, ByVal Caption_ As String)
        MsgBox(Text_, MsgBoxStyle.Information Or RTL, Caption_)
    End Sub

    Public Shared Function Question(ByVal Text_ As String, ByVal Caption_ As String) As MsgBoxResult
        Return MsgBox(Text_, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or RTL, Caption_)
    End Function

    ' Asks before a delete; No is the default button.
    Public Shared Function Delete(ByVal Text_ As String, ByVal Caption_ As String) As MsgBoxResult
        Return MsgBox(Text_, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton2 Or RTL, Caption_)
    End Function

    ' An error of the database.
    Public Shared Sub ErrSql(ByVal Text_ As String)
        MsgBox(Text_, MsgBoxStyle.Critical Or RTL, "خطای پایگاه داده")
    End Sub
#End Region

#Region " GetFarsiException "
    ' The error in Persian words for the errors a user meets; otherwise the message itself.
    Public Shared Function GetFarsiException(ByVal ex As SqlException) As String
        ' Nothing gives an empty string rather than an exception, so the result can be shown
        ' without a prior check.
        If ex Is Nothing Then Return ""
        ' These are SQL Server error numbers: 2627 and 2601 are duplicate keys, 515 is a NULL in a
        ' NOT NULL column, 8152 and 2628 are truncated text, 8115 and 220 are arithmetic overflow,
        ' 1205 is a deadlock victim, 18456 is a failed login and 4060 is a database that cannot be
        ' opened.
        Select Case ex.Number
            Case 2627, 2601
                Return "اطلاعات وارد شده تکراری است و قبلا ثبت شده است"
            ' 547 is a constraint conflict, and the message text decides which kind. Text naming
            ' DELETE means a row still referenced elsewhere; text naming CHECK means a check
            ' constraint. Anything else, such as an INSERT against a foreign key, means a missing
            ' referenced row. DELETE is tested first.
            Case 547
                If ex.Message.IndexOf("DELETE", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return "این اطلاعات در قسمت های دیگر استفاده شده است و امکان حذف یا تغییر آن وجود ندارد"
                ElseIf ex.Message.IndexOf("CHECK", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return "مقدار وارد شده با محدودیت های تعریف شده برای این اطلاعات سازگار نیست"
                End If
                Return "اطلاعات وابسته وارد شده در سیستم وجود ندارد"
            Case 515
                Return "مقدار یکی از فیلدهای اجباری وارد نشده است"
            Case 8152, 2628
                Return "طول اطلاعات وارد شده بیش از حد مجاز است"
            Case 8115, 220
                Return "مقدار عددی وارد شده بیش از حد مجاز است"
            Case 1205
                Return "اطلاعات در حال استفاده کاربر دیگری است، لطفا مجددا سعی نمایید"
            ' -2 is the client-side timeout of SqlClient. The rest are failures to reach the
            ' server, for example 10061, connection refused.
            Case -2
                Return "زمان انتظار برای پاسخ سرور پایگاه داده به پایان رسید"
            Case 18456
                Return "ورود به سرور پایگاه داده ناموفق بود، نام کاربری یا کلمه عبور صحیح نمی باشد"
            Case 4060
                Return "پایگاه داده مورد نظر یافت نشد یا اجازه دسترسی به آن وجود ندارد"
            Case 53, 2, 40, -1, 10060, 10061
                Return "ارتباط با سرور پایگاه داده برقرار نشد"
        End Select
        ' Any other number shows the server's own message text.
        Return ex.Message
    End Function
#End Region

End Class
