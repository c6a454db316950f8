' Stands in for Microsoft SQL Server: SQL Server data types, and the conversions between SQLite values and them.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Engine

    ' A SQL Server type: base name (lower case) with length / precision / scale.
    Public Class TypeSpec
        Public Name As String
        Public Length As Integer = 0          ' -1 for MAX
        Public Prec As Integer = 0
        Public Scale As Integer = 0

        Public Sub New(ByVal name As String, Optional ByVal a As Integer = 0, Optional ByVal b As Integer = 0)
            Me.Name = name.ToLowerInvariant
            Select Case Me.Name
                Case "decimal", "numeric"
                    Prec = If(a > 0, a, 18) : Scale = b
                Case "money"
                    Prec = 19 : Scale = 4
                Case "smallmoney"
                    Prec = 10 : Scale = 4
                Case Else
                    Length = a
            End Select
        End Sub

        Public ReadOnly Property IsChar As Boolean
            Get
                Select Case Name
                    ' In SQL Server, time is a date and time type. Here it counts as a character
                    ' type and is left out of IsDate, so CastTo copies its text rather than
                    ' parsing it.
                    Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "xml", "time", "string"
                        Return True
                End Select
                Return False
            End Get
        End Property

        Public ReadOnly Property IsInteger As Boolean
            Get
                Select Case Name
                    Case "int", "bigint", "smallint", "tinyint", "integer"
                        Return True
                End Select
                Return False
            End Get
        End Property

        Public ReadOnly Property IsExact As Boolean
            Get
                Return Name = "decimal" OrElse Name = "numeric" OrElse Name = "money" OrElse Name = "smallmoney"
            End Get
        End Property

        Public ReadOnly Property IsFloat As Boolean
            Get
                Return Name = "float" OrElse Name = "real"
            End Get
        End Property

        Public ReadOnly Property IsDate As Boolean
            Get
                Select Case Name
                    Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset"
                        Return True
                End Select
                Return False
            End Get
        End Property

        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return IsInteger OrElse IsExact OrElse IsFloat OrElse Name = "bit"
            End Get
        End Property

        Public Overrides Function ToString() As String
            If IsExact AndAlso (Name = "decimal" OrElse Name = "numeric") Then Return Name & "(" & Prec & "," & Scale & ")"
            If Length = -1 Then Return Name & "(max)"
            If Length > 0 Then Return Name & "(" & Length & ")"
            Return Name
        End Function

        ' "nvarchar(50)", "t_decimal(18,2)", "INTEGER" (identity), "bigint" ...
        Public Shared Function Parse(ByVal text As String) As TypeSpec
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim s As String = text.Trim
            ' identity columns are INTEGER PRIMARY KEY (their SQL Server type is in a comment of the table's text)
            If String.Equals(s, "INTEGER", StringComparison.OrdinalIgnoreCase) Then Return New TypeSpec("bigint")
            If s.StartsWith("t_", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(2)
            Dim m As Match = Regex.Match(s, "^\s*([A-Za-z_][A-Za-z0-9_ ]*?)\s*(?:\(\s*(-?\d+|max)\s*(?:,\s*(\d+)\s*)?\))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Dim name As String = m.Groups(1).Value.Trim.ToLowerInvariant
            Select Case name
                Case "int", "integer", "bigint", "smallint", "tinyint", "bit", "float", "real", "decimal", "numeric", "money",
                     "smallmoney", "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset", "time", "char", "varchar",
                     "nchar", "nvarchar", "text", "ntext", "sysname", "xml", "uniqueidentifier", "binary", "varbinary", "image",
                     "timestamp", "rowversion", "sql_variant"
                Case "double precision", "double"
                    name = "float"
                ' In SQL Server, character varying means varchar, but this stub maps it to
                ' nvarchar.
                Case "national char varying", "character varying"
                    name = "nvarchar"
                Case Else
                    Return Nothing
            End Select
            If name = "integer" Then name = "int"
            Dim a As Integer = 0, b As Integer = 0
            If m.Groups(2).Success Then
                If String.Equals(m.Groups(2).Value, "max", StringComparison.OrdinalIgnoreCase) Then
                    a = -1
                Else
                    a = Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
                End If
            End If
            If m.Groups(3).Success Then b = Integer.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture)
            Return New TypeSpec(name, a, b)
        End Function

        ' The type of a .NET value (parameters, variables).
        Public Shared Function OfValue(ByVal v As Object) As TypeSpec
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            Select Case Type.GetTypeCode(v.GetType)
                Case TypeCode.String, TypeCode.Char : Return New TypeSpec("nvarchar", 4000)
                Case TypeCode.Boolean : Return New TypeSpec("bit")
                Case TypeCode.Byte : Return New TypeSpec("tinyint")
                Case TypeCode.Int16 : Return New TypeSpec("smallint")
                Case TypeCode.Int32 : Return New TypeSpec("int")
                Case TypeCode.Int64 : Return New TypeSpec("bigint")
                Case TypeCode.Double, TypeCode.Single : Return New TypeSpec("float")
                Case TypeCode.Decimal : Return New TypeSpec("decimal", 38, Math.Min(DecimalScale(CDec(v)), 38))
                Case TypeCode.DateTime : Return New TypeSpec("datetime")
            End Select
            If TypeOf v Is Guid Then Return New TypeSpec("uniqueidentifier")
            If TypeOf v Is Byte() Then Return New TypeSpec("varbinary", -1)
            Return Nothing
        End Function

        Public Shared Function DecimalScale(ByVal d As Decimal) As Integer
            Return (Decimal.GetBits(d)(3) >> 16) And &HFF
        End Function
    End Class

    Public Module ValueConv

        Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
        Private ReadOnly GuidRx As New Regex("^[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}$")
        Private ReadOnly DateRx As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}(\.\d{1,7})?$")
        Private ReadOnly DateFormats() As String = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
            "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy/MM/dd",
            "yyyy/MM/dd HH:mm:ss", "MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss", "yyyy-MM-dd HH:mm", "HH:mm:ss", "HH:mm"}

        ' A .NET value as SQLite stores it.
        Public Function ToSqlite(ByVal v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Select Case Type.GetTypeCode(v.GetType)
                Case TypeCode.Boolean : Return If(CBool(v), 1L, 0L)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64
                    Return System.Convert.ToInt64(v)
                Case TypeCode.UInt64 : Return CDbl(v)
                Case TypeCode.Single, TypeCode.Double : Return System.Convert.ToDouble(v)
                Case TypeCode.Decimal
                    Dim d As Decimal = CDec(v)
                    If d = Decimal.Truncate(d) AndAlso Math.Abs(d) < 900000000000000000D Then Return CLng(d)
                    Return CDbl(d)
                ' SQL Server datetime rounds to steps of .000, .003 or .007 seconds, and datetime2
                ' keeps up to 100 ns. This stub writes every DateTime cut to whole milliseconds.
                Case TypeCode.DateTime : Return CDate(v).ToString(DateFormat, Inv)
                Case TypeCode.String : Return CStr(v)
                Case TypeCode.Char : Return v.ToString
            End Select
            If TypeOf v Is Guid Then Return DirectCast(v, Guid).ToString("D").ToLowerInvariant
            If TypeOf v Is Byte() Then Return v
            If TypeOf v Is TimeSpan Then Return DirectCast(v, TimeSpan).ToString("hh\:mm\:ss", Inv)
            ' The offset of a DateTimeOffset is dropped, unlike SQL Server's datetimeoffset, which
            ' keeps it.
            If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).DateTime.ToString(DateFormat, Inv)
            Return v.ToString
        End Function

        Public Function LooksGuid(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso s.Length = 36 AndAlso GuidRx.IsMatch(s)
        End Function

        Public Function LooksDate(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso s.Length >= 19 AndAlso s.Length <= 27 AndAlso DateRx.IsMatch(s)
        End Function

        Public Function TryDate(ByVal v As Object, ByRef d As DateTime) As Boolean
            If TypeOf v Is DateTime Then d = CDate(v) : Return True
            If TypeOf v Is String Then
                Dim s As String = CStr(v).Trim
                If DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return True
                Return DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d)
            End If
            Return False
        End Function

        Public Function TryNumber(ByVal v As Object, ByRef d As Double) As Boolean
            If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then d = System.Convert.ToDouble(v) : Return True
            If TypeOf v Is String Then Return Double.TryParse(CStr(v).Trim, NumberStyles.Float, Inv, d)
            Return False
        End Function

        Public Function TryDecimal(ByVal v As Object, ByRef d As Decimal) As Boolean
            Try
                If TypeOf v Is Long Then d = CDec(CLng(v)) : Return True
                If TypeOf v Is Double Then d = CDec(CDbl(v)) : Return True
                If TypeOf v Is Decimal Then d = CDec(v) : Return True
                If TypeOf v Is String Then Return Decimal.TryParse(CStr(v).Trim, NumberStyles.Float, Inv, d)
            Catch ex As OverflowException
            End Try
            Return False
        End Function

        Public Function TryBool(ByVal v As Object, ByRef b As Boolean) As Boolean
            If TypeOf v Is Long Then b = CLng(v) <> 0 : Return True
            If TypeOf v Is Double Then b = CDbl(v) <> 0 : Return True
            If TypeOf v Is String Then
                Dim s As String = CStr(v).Trim
                If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then b = True : Return True
                If String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then b = False : Return True
                Dim d As Double
                If Double.TryParse(s, NumberStyles.Float, Inv, d) Then b = d <> 0 : Return True
            End If
            Return False
        End Function

        ' SQLite value as text, as SQL Server would write it.
        Public Function AsText(ByVal v As Object) As String
            If TypeOf v Is Double Then
                Dim d As Double = CDbl(v)
                ' SQL Server's default float-to-text conversion uses at most six significant
                ' digits, in scientific form for large values. This stub prints whole numbers
                ' below 1E15 plainly and writes the rest in round-trip form.
                If d = Math.Truncate(d) AndAlso Math.Abs(d) < 1.0E+15 Then Return d.ToString("0", Inv)
                Return d.ToString("R", Inv)
            End If
            If TypeOf v Is Byte() Then Return System.Text.Encoding.Unicode.GetString(DirectCast(v, Byte()))
            If TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Nothing, Inv)
            Return v.ToString
        End Function

        ' Converts a SQLite value to the SQLite value of a SQL Server type (CAST, variables, typed columns).
        ' Throws InvalidCastException when SQL Server would fail the conversion.
        Public Function CastTo(ByVal v As Object, ByVal t As TypeSpec) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse t Is Nothing Then Return If(v, DBNull.Value)
            If t.IsInteger Then
                Dim d As Double
                ' No range check follows. SQL Server raises an arithmetic overflow when the value
                ' does not fit int, smallint or tinyint, while this stub returns any Long as it
                ' is.
                If TypeOf v Is Long Then Return v
                If TypeOf v Is String AndAlso Long.TryParse(CStr(v).Trim, NumberStyles.Integer, Inv, Nothing) Then Return Long.Parse(CStr(v).Trim, Inv)
                If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
                If TryNumber(v, d) AndAlso TypeOf v IsNot String Then Return CLng(Math.Truncate(d))
                Throw New InvalidCastException("Conversion failed when converting the value '" & AsText(v) & "' to data type " & t.Name & ".")
            End If
            If t.Name = "bit" Then
                Dim b As Boolean
                If TryBool(v, b) Then Return If(b, 1L, 0L)
                Throw New InvalidCastException("Conversion failed when converting the value '" & AsText(v) & "' to data type bit.")
            End If
            If t.IsExact Then
                Dim d As Decimal
                If TryDecimal(v, d) Then
                    ' SQL Server fails with an arithmetic overflow when the rounded value needs
                    ' more digits than the precision allows. Prec is never checked here, and
                    ' fractional results become Double.
                    d = Math.Round(d, t.Scale, MidpointRounding.AwayFromZero)
                    If d = Decimal.Truncate(d) AndAlso Math.Abs(d) < 900000000000000000D Then Return CLng(d)
                    Return CDbl(d)
                End If
                Throw New InvalidCastException("Error converting data type " & TypeName(v) & " to numeric.")
            End If
            If t.IsFloat Then
                Dim d As Double
                If TryNumber(v, d) Then Return d
                Throw New InvalidCastException("Error converting data type nvarchar to float.")
            End If
            If t.IsDate Then
                Dim d As DateTime
                If TryDate(v, d) Then
                    If t.Name = "date" Then d = d.Date
                    ' smalldatetime is not rounded to the minute as it is in SQL Server, and every
                    ' date type gets the same millisecond text.
                    Return d.ToString(DateFormat, Inv)
                End If
                Throw New InvalidCastException("Conversion failed when converting date and/or time from character string.")
            End If
            If t.Name = "uniqueidentifier" Then
                Dim g As Guid
                If TypeOf v Is Byte() AndAlso DirectCast(v, Byte()).Length = 16 Then Return New Guid(DirectCast(v, Byte())).ToString("D")
                If Guid.TryParse(AsText(v), g) Then Return g.ToString("D")
                Throw New InvalidCastException("Conversion failed when converting from a character string to uniqueidentifier.")
            End If
            If t.IsChar Then
                Dim s As String = AsText(v)
                ' SQL Server pads char and nchar with spaces to their length, but this stub only
                ' shortens and never pads.
                If t.Length > 0 AndAlso s.Length > t.Length Then s = s.Substring(0, t.Length)
                Return s
            End If
            If t.Name = "varbinary" OrElse t.Name = "binary" OrElse t.Name = "image" Then
                If TypeOf v Is Byte() Then Return v
                If TypeOf v Is String Then Return System.Text.Encoding.Unicode.GetBytes(CStr(v))
                If TypeOf v Is Long Then
                    Dim b() As Byte = BitConverter.GetBytes(CLng(v))
                    Array.Reverse(b)
                    Return b
                End If
            End If
            Return v
        End Function

        Private Function TypeName(ByVal v As Object) As String
            If TypeOf v Is String Then Return "nvarchar"
            If TypeOf v Is Double Then Return "float"
            If TypeOf v Is Long Then Return "bigint"
            Return "varbinary"
        End Function

    End Module

End Namespace
