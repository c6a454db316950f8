' Stands in for Microsoft SQL Server: T-SQL built-in functions that SQLite lacks, registered as SQLite functions.
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace Engine

    Public Module TsqlFunctions

        Public Sub RegisterAll()
            For Each t As Type In GetType(TsqlFunctions).Assembly.GetTypes
                If Not t.IsAbstract AndAlso t.IsSubclassOf(GetType(SqliteFunction)) AndAlso t.GetCustomAttributes(GetType(SqliteFunctionAttribute), False).Length > 0 Then
                    SqliteFunction.RegisterFunction(t)
                End If
            Next
        End Sub

        Friend Function IsNull(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        Friend Function ToLong(ByVal v As Object) As Long
            Dim d As Double
            If TryNumber(v, d) Then Return CLng(Math.Truncate(d))
            Throw New InvalidCastException("Conversion failed when converting the value '" & AsText(v) & "' to data type int.")
        End Function

        Friend Function ToDate(ByVal v As Object) As DateTime
            Dim d As DateTime
            If TryDate(v, d) Then Return d
            Dim n As Double
            If TryNumber(v, n) AndAlso TypeOf v IsNot String Then Return New DateTime(1900, 1, 1).AddDays(n)
            Throw New InvalidCastException("Conversion failed when converting date and/or time from character string.")
        End Function

        Friend Function NormPart(ByVal p As Object) As String
            Dim s As String = AsText(p).Trim.ToLowerInvariant
            Select Case s
                Case "yy", "yyyy", "year" : Return "year"
                Case "qq", "q", "quarter" : Return "quarter"
                Case "mm", "m", "month" : Return "month"
                Case "dy", "y", "dayofyear" : Return "dayofyear"
                Case "dd", "d", "day" : Return "day"
                Case "wk", "ww", "week" : Return "week"
                Case "dw", "w", "weekday" : Return "weekday"
                Case "hh", "hour" : Return "hour"
                Case "mi", "n", "minute" : Return "minute"
                Case "ss", "s", "second" : Return "second"
                Case "ms", "millisecond" : Return "millisecond"
            End Select
            ' SQL Server also accepts the microsecond, nanosecond, ISO week and time-zone offset
            ' dateparts, such as mcs, ns, isowk and tz; this stub throws for them as if they were
            ' unknown.
            Throw New ArgumentException("'" & s & "' is not a recognized datepart option.")
        End Function

        Friend Function DateText(ByVal d As DateTime) As String
            Return d.ToString(DateFormat, Inv)
        End Function

        ' CONVERT(char type, datetime, style) formats.
        Friend Function StyleFormat(ByVal style As Integer) As String
            Select Case style
                Case 1 : Return "MM/dd/yy"
                Case 101 : Return "MM/dd/yyyy"
                Case 2 : Return "yy.MM.dd"
                Case 102 : Return "yyyy.MM.dd"
                Case 3 : Return "dd/MM/yy"
                Case 103 : Return "dd/MM/yyyy"
                Case 4 : Return "dd.MM.yy"
                Case 104 : Return "dd.MM.yyyy"
                Case 5 : Return "dd-MM-yy"
                Case 105 : Return "dd-MM-yyyy"
                Case 6 : Return "dd MMM yy"
                Case 106 : Return "dd MMM yyyy"
                Case 7 : Return "MMM dd, yy"
                Case 107 : Return "MMM dd, yyyy"
                Case 8, 108 : Return "HH:mm:ss"
                Case 10 : Return "MM-dd-yy"
                Case 110 : Return "MM-dd-yyyy"
                Case 11 : Return "yy/MM/dd"
                Case 111 : Return "yyyy/MM/dd"
                Case 12 : Return "yyMMdd"
                Case 112 : Return "yyyyMMdd"
                Case 14, 114 : Return "HH:mm:ss:fff"
                Case 20, 120 : Return "yyyy-MM-dd HH:mm:ss"
                Case 21, 121, 25 : Return "yyyy-MM-dd HH:mm:ss.fff"
                Case 23 : Return "yyyy-MM-dd"
                Case 126 : Return "yyyy-MM-ddTHH:mm:ss.fff"
                ' SQL Server pads the day and the hour with a leading space for styles 0 and 100,
                ' for example "Jan  5 2024  3:07PM"; this pattern gives "Jan 5 2024 3:07PM".
                Case 0, 100 : Return "MMM d yyyy h:mmtt"
            End Select
            ' SQL Server raises an error when a style is not valid, and it supports further styles
            ' such as 9, 109, 13 and 113. Here any style not listed gives Nothing, and
            ' ConvertValue then casts without applying the style.
            Return Nothing
        End Function

        ' CAST / CONVERT: the value in the named type; with a style, dates written as text use it.
        Friend Function ConvertValue(ByVal v As Object, ByVal typeText As String, ByVal style As Object) As Object
            If IsNull(v) Then Return DBNull.Value
            Dim t As TypeSpec = TypeSpec.Parse(typeText)
            If t Is Nothing Then Throw New ArgumentException("Type " & typeText & " is not a defined system type.")
            If t.IsChar AndAlso Not IsNull(style) AndAlso TypeOf v Is String AndAlso LooksDate(CStr(v)) Then
                Dim f As String = StyleFormat(CInt(ToLong(style)))
                If f IsNot Nothing Then
                    Dim s As String = ToDate(v).ToString(f, Inv)
                    If t.Length > 0 AndAlso s.Length > t.Length Then s = s.Substring(0, t.Length)
                    Return s
                End If
            End If
            If t.IsChar AndAlso t.Length = 0 AndAlso Not typeText.Contains("(") Then t.Length = 30
            Return CastTo(v, t)
        End Function

    End Module

#Region " Functions "
    ' Base of the functions: an error inside becomes the statement's error (it must not cross SQLite's native frames).
    Public MustInherit Class TsqlFn
        Inherits SqliteFunction

        <ThreadStatic> Public Shared PendingError As String

        Protected MustOverride Function Run(ByVal args() As Object) As Object

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Try
                Return Run(args)
            Catch ex As Exception
                If PendingError Is Nothing Then PendingError = ex.Message
                Return DBNull.Value
            End Try
        End Function
    End Class

    <SqliteFunction(Name:="tsql_getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnGetDate
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            Return DateText(DateTime.Now)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_getutcdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnGetUtcDate
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            Return DateText(DateTime.UtcNow)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnNewId
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            Return Guid.NewGuid.ToString("D")
        End Function
    End Class

    <SqliteFunction(Name:="tsql_len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnLen
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Return CLng(AsText(args(0)).TrimEnd(" "c).Length)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_datalength", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnDataLength
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            If TypeOf args(0) Is Byte() Then Return CLng(DirectCast(args(0), Byte()).Length)
            If TypeOf args(0) Is Long Then Return 8L
            If TypeOf args(0) Is Double Then Return 8L
            Return CLng(AsText(args(0)).Length * 2)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnCharIndex
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If args.Length < 2 OrElse IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim needle As String = AsText(args(0)), hay As String = AsText(args(1))
            Dim start As Integer = 0
            If args.Length > 2 AndAlso Not IsNull(args(2)) Then start = Math.Max(0, CInt(ToLong(args(2))) - 1)
            If start > hay.Length Then Return 0L
            Return CLng(hay.IndexOf(needle, start, StringComparison.OrdinalIgnoreCase) + 1)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnLeft
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim s As String = AsText(args(0))
            Dim n As Integer = CInt(ToLong(args(1)))
            If n < 0 Then Throw New ArgumentException("Invalid length parameter passed to the left function.")
            Return If(n >= s.Length, s, s.Substring(0, n))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnRight
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim s As String = AsText(args(0))
            Dim n As Integer = CInt(ToLong(args(1)))
            If n < 0 Then Throw New ArgumentException("Invalid length parameter passed to the right function.")
            Return If(n >= s.Length, s, s.Substring(s.Length - n))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_substring", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnSubstring
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) OrElse IsNull(args(2)) Then Return DBNull.Value
            Dim s As String = AsText(args(0))
            Dim st As Long = ToLong(args(1)), ln As Long = ToLong(args(2))
            If ln < 0 Then Throw New ArgumentException("Invalid length parameter passed to the substring function.")
            Dim a As Long = Math.Max(st, 1), b As Long = Math.Min(st + ln, s.Length + 1)
            If b <= a Then Return ""
            Return s.Substring(CInt(a - 1), CInt(b - a))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnDateDiff
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(1)) OrElse IsNull(args(2)) Then Return DBNull.Value
            Dim a As DateTime = ToDate(args(1)), b As DateTime = ToDate(args(2))
            Select Case NormPart(args(0))
                Case "year" : Return CLng(b.Year - a.Year)
                Case "quarter" : Return CLng((b.Year * 4 + (b.Month - 1) \ 3) - (a.Year * 4 + (a.Month - 1) \ 3))
                Case "month" : Return CLng((b.Year * 12 + b.Month) - (a.Year * 12 + a.Month))
                Case "day", "dayofyear", "weekday" : Return CLng((b.Date - a.Date).TotalDays)
                Case "week" : Return CLng(Math.Floor((b.Date.AddDays(-CInt(b.DayOfWeek)) - a.Date.AddDays(-CInt(a.DayOfWeek))).TotalDays / 7))
                Case "hour" : Return CLng(Math.Floor((Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).TotalHours))
                Case "minute" : Return CLng(Math.Floor((Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).TotalMinutes))
                Case "second" : Return CLng(Math.Floor((Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).TotalSeconds))
                Case Else : Return CLng((Trunc(b, TimeSpan.TicksPerMillisecond) - Trunc(a, TimeSpan.TicksPerMillisecond)).TotalMilliseconds)
            End Select
        End Function

        Private Shared Function Trunc(ByVal d As DateTime, ByVal unit As Long) As DateTime
            Return New DateTime(d.Ticks - d.Ticks Mod unit)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnDateAdd
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(1)) OrElse IsNull(args(2)) Then Return DBNull.Value
            Dim n As Long = ToLong(args(1))
            Dim d As DateTime = ToDate(args(2))
            Select Case NormPart(args(0))
                Case "year" : d = d.AddYears(CInt(n))
                Case "quarter" : d = d.AddMonths(CInt(n * 3))
                Case "month" : d = d.AddMonths(CInt(n))
                Case "day", "dayofyear", "weekday" : d = d.AddDays(n)
                Case "week" : d = d.AddDays(n * 7)
                Case "hour" : d = d.AddHours(n)
                Case "minute" : d = d.AddMinutes(n)
                Case "second" : d = d.AddSeconds(n)
                Case Else : d = d.AddMilliseconds(n)
            End Select
            Return DateText(d)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnDatePart
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(1)) Then Return DBNull.Value
            Dim d As DateTime = ToDate(args(1))
            Select Case NormPart(args(0))
                Case "year" : Return CLng(d.Year)
                Case "quarter" : Return CLng((d.Month - 1) \ 3 + 1)
                Case "month" : Return CLng(d.Month)
                Case "dayofyear" : Return CLng(d.DayOfYear)
                Case "day" : Return CLng(d.Day)
                Case "week" : Return CLng(CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday))
                ' Always counts Sunday as day 1. SQL Server numbers weekdays by the session's SET
                ' DATEFIRST setting, so its result differs whenever DATEFIRST is not 7.
                Case "weekday" : Return CLng(CInt(d.DayOfWeek) + 1)
                Case "hour" : Return CLng(d.Hour)
                Case "minute" : Return CLng(d.Minute)
                Case "second" : Return CLng(d.Second)
                Case Else : Return CLng(d.Millisecond)
            End Select
        End Function
    End Class

    <SqliteFunction(Name:="tsql_datename", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnDateName
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(1)) Then Return DBNull.Value
            Dim d As DateTime = ToDate(args(1))
            Select Case NormPart(args(0))
                ' Day and month names always come out in English from the invariant culture. SQL
                ' Server uses the session language, which this stub ignores.
                Case "weekday" : Return d.DayOfWeek.ToString
                Case "month" : Return Inv.DateTimeFormat.GetMonthName(d.Month)
                Case "year" : Return d.Year.ToString(Inv)
                Case "quarter" : Return ((d.Month - 1) \ 3 + 1).ToString(Inv)
                Case "dayofyear" : Return d.DayOfYear.ToString(Inv)
                Case "day" : Return d.Day.ToString(Inv)
                Case "week" : Return Inv.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday).ToString(Inv)
                Case "hour" : Return d.Hour.ToString(Inv)
                Case "minute" : Return d.Minute.ToString(Inv)
                Case "second" : Return d.Second.ToString(Inv)
                Case Else : Return d.Millisecond.ToString(Inv)
            End Select
        End Function
    End Class

    <SqliteFunction(Name:="tsql_cast", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnCast
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            Return TsqlFunctions.ConvertValue(args(0), AsText(args(1)), DBNull.Value)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnConvert
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            Return TsqlFunctions.ConvertValue(args(1), AsText(args(0)), If(args.Length > 2, args(2), DBNull.Value))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_trycast", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnTryCast
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            Try
                Return TsqlFunctions.ConvertValue(args(0), AsText(args(1)), DBNull.Value)
            Catch ex As Exception
                Return DBNull.Value
            End Try
        End Function
    End Class

    <SqliteFunction(Name:="tsql_str", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnStr
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Dim d As Double
            If Not TryNumber(args(0), d) Then Throw New InvalidCastException("Error converting data type nvarchar to float.")
            Dim len As Integer = If(args.Length > 1, CInt(ToLong(args(1))), 10)
            Dim dec As Integer = If(args.Length > 2, CInt(ToLong(args(2))), 0)
            Dim s As String = Math.Round(d, dec, MidpointRounding.AwayFromZero).ToString("F" & dec, Inv)
            If s.Length > len Then Return New String("*"c, len)
            Return s.PadLeft(len)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_round", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnRound
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Dim n As Integer = If(args.Length > 1, CInt(ToLong(args(1))), 0)
            Dim trunc As Boolean = args.Length > 2 AndAlso Not IsNull(args(2)) AndAlso ToLong(args(2)) <> 0
            If TypeOf args(0) Is Long AndAlso n >= 0 Then Return args(0)
            Dim d As Decimal
            If Not TryDecimal(args(0), d) Then Return args(0)
            Dim f As Decimal = CDec(Math.Pow(10, Math.Abs(n)))
            Dim r As Decimal
            If n >= 0 Then
                r = If(trunc, Decimal.Truncate(d * f) / f, Math.Round(d, Math.Min(n, 28), MidpointRounding.AwayFromZero))
            Else
                r = If(trunc, Decimal.Truncate(d / f) * f, Math.Round(d / f, 0, MidpointRounding.AwayFromZero) * f)
            End If
            If TypeOf args(0) Is Long Then Return CLng(r)
            Return CDbl(r)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_floor", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnFloor
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) OrElse TypeOf args(0) Is Long Then Return args(0)
            Dim d As Double
            ' A value that does not parse as a number gives NULL here. SQL Server raises a
            ' conversion error instead, and so does CEILING below.
            If Not TryNumber(args(0), d) Then Return DBNull.Value
            Return Math.Floor(d)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_ceiling", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnCeiling
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) OrElse TypeOf args(0) Is Long Then Return args(0)
            Dim d As Double
            If Not TryNumber(args(0), d) Then Return DBNull.Value
            Return Math.Ceiling(d)
        End Function
    End Class

    <SqliteFunction(Name:="tsql_power", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnPower
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim a As Double, b As Double
            TryNumber(args(0), a) : TryNumber(args(1), b)
            Dim r As Double = Math.Pow(a, b)
            If TypeOf args(0) Is Long AndAlso r = Math.Truncate(r) AndAlso Math.Abs(r) < 9.0E+18 Then Return CLng(r)
            Return r
        End Function
    End Class

    <SqliteFunction(Name:="tsql_replicate", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnReplicate
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
            Dim n As Long = ToLong(args(1))
            If n < 0 Then Return DBNull.Value
            Return String.Concat(Enumerable.Repeat(AsText(args(0)), CInt(n)))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_space", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnSpace
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            ' A negative count gives an empty string here, whereas SQL Server's SPACE returns NULL
            ' for a negative argument.
            Return New String(" "c, CInt(Math.Max(0, ToLong(args(0)))))
        End Function
    End Class

    <SqliteFunction(Name:="tsql_isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnIsNumeric
        Inherits TsqlFn
        Protected Overrides Function Run(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return 0L
            If TypeOf args(0) Is Long OrElse TypeOf args(0) Is Double Then Return 1L
            Dim d As Double
            Return If(Double.TryParse(AsText(args(0)).Trim, NumberStyles.Any, Inv, d), 1L, 0L)
        End Function
    End Class
#End Region

End Namespace
