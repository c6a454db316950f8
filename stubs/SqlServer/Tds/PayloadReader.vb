' Stands in for Microsoft SQL Server: reads TDS request payloads (ALL_HEADERS, RPC parameters with their TYPE_INFO).
Imports System.Globalization
Imports System.Numerics
Imports System.Text
Imports SqlServer.Engine

Namespace Tds

    ' A parameter of an RPC request.
    Public Class RpcParam
        ''' <summary>
        ''' Decodes the RPC parameters a client sends, each into a name, a TypeSpec and a .NET
        ''' value. Unlike SQL Server, which also accepts sql_variant and table-valued parameters,
        ''' any TYPE_INFO id not listed in ReadTypeInfo is answered with error 50000.
        ''' </summary>
        Public Name As String
        Public Type As TypeSpec
        Public Value As Object
        Public IsOutput As Boolean
    End Class

    Public Class PayloadReader

        Private ReadOnly _b() As Byte
        Private _p As Integer

        Public Sub New(ByVal b() As Byte, Optional ByVal start As Integer = 0)
            _b = b
            _p = start
        End Sub

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return _p >= _b.Length
            End Get
        End Property

        Public Property Position As Integer
            Get
                Return _p
            End Get
            Set(ByVal value As Integer)
                _p = value
            End Set
        End Property

#Region " Primitives "
        Public Function U8() As Byte
            If _p >= _b.Length Then Throw New IndexOutOfRangeException("TDS request ends early.")
            _p += 1
            Return _b(_p - 1)
        End Function

        Public Function U16() As Integer
            Dim v As Integer = BitConverter.ToUInt16(_b, _p)
            _p += 2
            Return v
        End Function

        Public Function I32() As Integer
            Dim v As Integer = BitConverter.ToInt32(_b, _p)
            _p += 4
            Return v
        End Function

        Public Function U32() As UInteger
            Dim v As UInteger = BitConverter.ToUInt32(_b, _p)
            _p += 4
            Return v
        End Function

        Public Function U64() As ULong
            Dim v As ULong = BitConverter.ToUInt64(_b, _p)
            _p += 8
            Return v
        End Function

        Public Function Bytes(ByVal n As Integer) As Byte()
            If n < 0 OrElse _p + n > _b.Length Then Throw New IndexOutOfRangeException("TDS request ends early.")
            Dim r(n - 1) As Byte
            Array.Copy(_b, _p, r, 0, n)
            _p += n
            Return r
        End Function

        Public Function UnicodeChars(ByVal n As Integer) As String
            Return Encoding.Unicode.GetString(Bytes(n * 2))
        End Function

        Public Function BVarChar() As String
            Return UnicodeChars(U8())
        End Function

        Public Function Rest() As Byte()
            Return Bytes(_b.Length - _p)
        End Function

        ' ALL_HEADERS of SQL batch, RPC and transaction manager requests (TDS 7.2+).
        Public Sub SkipAllHeaders()
            If _b.Length - _p < 4 Then Return
            Dim total As Integer = BitConverter.ToInt32(_b, _p)
            If total >= 4 AndAlso total <= _b.Length - _p Then
                ' a plausible header block: its first header's length fits in it
                If total = 4 OrElse (total >= 10 AndAlso BitConverter.ToInt32(_b, _p + 4) <= total - 4) Then _p += total
            End If
        End Sub
#End Region

#Region " RPC parameters "
        Private Class TypeInfo
            Public Id As Byte
            Public MaxLen As Integer
            Public Prec As Byte
            Public Scale As Byte
            Public Collation() As Byte
            Public Plp As Boolean
        End Class

        Public Function Param() As RpcParam
            Dim p As New RpcParam
            p.Name = BVarChar()
            Dim status As Byte = U8()
            p.IsOutput = (status And 1) <> 0
            p.Value = ReadValue(ReadTypeInfo(), p.Type)
            Return p
        End Function

        Private Function ReadTypeInfo() As TypeInfo
            Dim t As New TypeInfo With {.Id = U8()}
            Select Case t.Id
                Case &H1F, &H30, &H32, &H34, &H38, &H3A, &H3B, &H3C, &H3D, &H3E, &H7A, &H7F
                    ' fixed length
                Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H2F, &H27, &H2D, &H25
                    t.MaxLen = U8()
                Case &H6A, &H6C, &H37, &H3F
                    t.MaxLen = U8() : t.Prec = U8() : t.Scale = U8()
                Case &H28
                Case &H29, &H2A, &H2B
                    t.Scale = U8()
                Case &HA5, &HAD
                    t.MaxLen = U16()
                    t.Plp = t.MaxLen = &HFFFF
                Case &HA7, &HAF, &HE7, &HEF
                    t.MaxLen = U16()
                    t.Collation = Bytes(5)
                    t.Plp = t.MaxLen = &HFFFF
                Case &H22
                    t.MaxLen = I32()
                Case &H23, &H63
                    t.MaxLen = I32()
                    t.Collation = Bytes(5)
                ' XML parameters are read past their schema info and then decoded as UTF-16 text
                ' with an nvarchar(max) TypeSpec, so the value reaches the engine as a string
                ' rather than as SQL Server's xml type.
                Case &HF1
                    If U8() <> 0 Then
                        BVarChar() : BVarChar()
                        UnicodeChars(U16())
                    End If
                    t.Plp = True
                Case Else
                    Throw New SqlError(50000, "The SQL Server stand-in does not take parameters of TDS type 0x" & t.Id.ToString("X2") & ".")
            End Select
            Return t
        End Function

        Private Function ReadPlp() As Byte()
            Dim total As ULong = U64()
            If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
            Dim ms As New IO.MemoryStream
            Do
                Dim n As Integer = CInt(U32())
                If n = 0 Then Exit Do
                ms.Write(_b, _p, n)
                _p += n
            Loop
            Return ms.ToArray
        End Function

        ''' <summary>
        ''' SQL Server decodes a collation with a nonzero sort id in that SQL collation's own code
        ''' page. Here every such collation is read as code page 1252, and so is any collation whose
        ''' LCID has no usable culture.
        ''' </summary>
        Private Shared Function CodePage(ByVal collation() As Byte) As Encoding
            Try
                If collation Is Nothing Then Return Encoding.GetEncoding(1252)
                Dim lcid As Integer = collation(0) Or (collation(1) << 8) Or ((collation(2) And &HF) << 16)
                Dim sortId As Integer = collation(4)
                If sortId <> 0 Then Return Encoding.GetEncoding(1252)
                Return Encoding.GetEncoding(New CultureInfo(lcid).TextInfo.ANSICodePage)
            Catch ex As Exception
                Return Encoding.GetEncoding(1252)
            End Try
        End Function

        Private Function ReadValue(ByVal t As TypeInfo, ByRef spec As TypeSpec) As Object
            Select Case t.Id
                Case &H1F : spec = Nothing : Return DBNull.Value
                Case &H30 : spec = New TypeSpec("tinyint") : Return U8()
                Case &H32 : spec = New TypeSpec("bit") : Return U8() <> 0
                Case &H34 : spec = New TypeSpec("smallint") : Return CShort(U16() - If(_b(_p - 1) >= 128, 65536, 0))
                Case &H38 : spec = New TypeSpec("int") : Return I32()
                Case &H7F : spec = New TypeSpec("bigint") : Return CLng(U64())
                Case &H3B : spec = New TypeSpec("real") : Return CDbl(BitConverter.ToSingle(Bytes(4), 0))
                Case &H3E : spec = New TypeSpec("float") : Return BitConverter.ToDouble(Bytes(8), 0)
                Case &H3C : spec = New TypeSpec("money") : Return Money(8)
                Case &H7A : spec = New TypeSpec("smallmoney") : Return Money(4)
                Case &H3D : spec = New TypeSpec("datetime") : Return DateTimeValue(8)
                Case &H3A : spec = New TypeSpec("smalldatetime") : Return DateTimeValue(4)
            End Select
            If t.Plp Then
                Dim b() As Byte = ReadPlp()
                Select Case t.Id
                    Case &HA5, &HAD : spec = New TypeSpec("varbinary", -1) : Return If(b Is Nothing, DirectCast(DBNull.Value, Object), b)
                    Case &HA7, &HAF : spec = New TypeSpec("varchar", -1) : Return If(b Is Nothing, DirectCast(DBNull.Value, Object), CodePage(t.Collation).GetString(b))
                    Case Else : spec = New TypeSpec("nvarchar", -1) : Return If(b Is Nothing, DirectCast(DBNull.Value, Object), Encoding.Unicode.GetString(b))
                End Select
            End If
            Select Case t.Id
                Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                    Dim n As Integer = U16()
                    Dim kind As String = UShortLenTypeName(t.Id)
                    spec = New TypeSpec(kind, If(kind.StartsWith("n"), t.MaxLen \ 2, t.MaxLen))
                    If n = &HFFFF Then Return DBNull.Value
                    Dim b() As Byte = Bytes(n)
                    Select Case t.Id
                        Case &HA5, &HAD : Return b
                        Case &HA7, &HAF : Return CodePage(t.Collation).GetString(b)
                        Case Else : Return Encoding.Unicode.GetString(b)
                    End Select
                Case &H22, &H23, &H63
                    Dim n As Integer = I32()
                    spec = New TypeSpec(If(t.Id = &H22, "image", If(t.Id = &H23, "text", "ntext")))
                    If n = -1 Then Return DBNull.Value
                    Dim b() As Byte = Bytes(n)
                    If t.Id = &H22 Then Return b
                    If t.Id = &H23 Then Return CodePage(t.Collation).GetString(b)
                    Return Encoding.Unicode.GetString(b)
            End Select
            ' BYTELEN values
            Dim len As Integer = U8()
            Select Case t.Id
                Case &H26
                    spec = New TypeSpec(If(t.MaxLen = 1, "tinyint", If(t.MaxLen = 2, "smallint", If(t.MaxLen = 4, "int", "bigint"))))
                    If len = 0 Then Return DBNull.Value
                    Dim b() As Byte = Bytes(len)
                    Select Case len
                        Case 1 : Return b(0)
                        Case 2 : Return BitConverter.ToInt16(b, 0)
                        Case 4 : Return BitConverter.ToInt32(b, 0)
                        Case Else : Return BitConverter.ToInt64(b, 0)
                    End Select
                Case &H68
                    spec = New TypeSpec("bit")
                    If len = 0 Then Return DBNull.Value
                    Return Bytes(len)(0) <> 0
                Case &H6D
                    spec = New TypeSpec("float")
                    If len = 0 Then Return DBNull.Value
                    If len = 4 Then Return CDbl(BitConverter.ToSingle(Bytes(4), 0))
                    Return BitConverter.ToDouble(Bytes(8), 0)
                Case &H6E
                    spec = New TypeSpec("money")
                    If len = 0 Then Return DBNull.Value
                    Return Money(len)
                Case &H6F
                    spec = New TypeSpec("datetime")
                    If len = 0 Then Return DBNull.Value
                    Return DateTimeValue(len)
                Case &H24
                    spec = New TypeSpec("uniqueidentifier")
                    If len = 0 Then Return DBNull.Value
                    Return New Guid(Bytes(16))
                Case &H6A, &H6C, &H37, &H3F
                    spec = New TypeSpec("decimal", t.Prec, t.Scale)
                    If len = 0 Then Return DBNull.Value
                    Dim sign As Byte = U8()
                    Dim mag() As Byte = Bytes(len - 1)
                    Dim m2(mag.Length) As Byte
                    Array.Copy(mag, m2, mag.Length)
                    Dim bi As New BigInteger(m2)
                    Dim d As Decimal
                    Try
                        d = CDec(bi.ToString(CultureInfo.InvariantCulture))
                        For k As Integer = 1 To t.Scale
                            d /= 10D
                        Next
                    Catch ex As OverflowException
                        ' Decimal holds about 28 digits, while SQL Server's decimal keeps up to
                        ' 38. A larger magnitude comes back here as a Double divided by 10^scale,
                        ' so its low digits are rounded off.
                        Return If(sign = 0, -1, 1) * CDbl(bi.ToString(CultureInfo.InvariantCulture)) / Math.Pow(10, t.Scale)
                    End Try
                    Return If(sign = 0, -d, d)
                Case &H28
                    spec = New TypeSpec("date")
                    If len = 0 Then Return DBNull.Value
                    Return New DateTime(1, 1, 1).AddDays(Int24(Bytes(3)))
                Case &H29
                    spec = New TypeSpec("time")
                    If len = 0 Then Return DBNull.Value
                    Return New TimeSpan(ScaledTicks(Bytes(len), t.Scale))
                Case &H2A, &H2B
                    spec = New TypeSpec(If(t.Id = &H2A, "datetime2", "datetimeoffset"))
                    If len = 0 Then Return DBNull.Value
                    Dim b() As Byte = Bytes(len)
                    Dim tlen As Integer = len - 3 - If(t.Id = &H2B, 2, 0)
                    Dim tb(tlen - 1) As Byte
                    Array.Copy(b, tb, tlen)
                    Dim db(2) As Byte
                    Array.Copy(b, tlen, db, 0, 3)
                    Dim d As DateTime = New DateTime(1, 1, 1).AddDays(Int24(db)).AddTicks(ScaledTicks(tb, t.Scale))
                    ' The offset minutes are added to the UTC time and a plain DateTime is
                    ' returned. The value keeps its local clock time but, unlike SQL Server's
                    ' datetimeoffset, loses the offset itself.
                    If t.Id = &H2B Then d = d.AddMinutes(BitConverter.ToInt16(b, tlen + 3))
                    Return d
                Case Else
                    spec = New TypeSpec("varbinary", len)
                    Return Bytes(len)
            End Select
        End Function

        Private Shared Function UShortLenTypeName(ByVal id As Byte) As String
            Select Case id
                Case &HA5 : Return "varbinary"
                Case &HAD : Return "binary"
                Case &HA7 : Return "varchar"
                Case &HAF : Return "char"
                Case &HE7 : Return "nvarchar"
                Case Else : Return "nchar"
            End Select
        End Function

        Private Shared Function Int24(ByVal b() As Byte) As Integer
            Return b(0) Or (b(1) << 8) Or (b(2) << 16)
        End Function

        Private Shared Function ScaledTicks(ByVal b() As Byte, ByVal scale As Integer) As Long
            Dim v As Long = 0
            For k As Integer = b.Length - 1 To 0 Step -1
                v = (v << 8) Or b(k)
            Next
            For k As Integer = scale To 6
                v *= 10
            Next
            Return v
        End Function

        Private Function Money(ByVal len As Integer) As Decimal
            If len = 4 Then Return I32() / 10000D
            Dim hi As Integer = I32()
            Dim lo As UInteger = U32()
            Return ((CLng(hi) << 32) Or lo) / 10000D
        End Function

        Private Function DateTimeValue(ByVal len As Integer) As DateTime
            If len = 4 Then
                Dim days As Integer = U16()
                Dim mins As Integer = U16()
                Return New DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins)
            End If
            Dim d As Integer = I32()
            Dim t As UInteger = U32()
            Return New DateTime(1900, 1, 1).AddDays(d).AddTicks(CLng(Math.Round(t * (TimeSpan.TicksPerSecond / 300.0R))))
        End Function
#End Region

    End Class

End Namespace
