' Stands in for Microsoft SQL Server: writes TDS response tokens (LOGINACK, ENVCHANGE, COLMETADATA, ROW, DONE, ERROR ...).
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports SqlServer.Engine

Namespace Tds

    Public Class TokenWriter

#Region " Constants "
        Public Const TokColMetadata As Byte = &H81
        Public Const TokRow As Byte = &HD1
        Public Const TokDone As Byte = &HFD
        Public Const TokDoneProc As Byte = &HFE
        Public Const TokDoneInProc As Byte = &HFF
        Public Const TokError As Byte = &HAA
        Public Const TokInfo As Byte = &HAB
        Public Const TokLoginAck As Byte = &HAD
        Public Const TokEnvChange As Byte = &HE3
        Public Const TokReturnStatus As Byte = &H79

        Public Const DoneMore As UShort = &H1
        Public Const DoneError As UShort = &H2
        Public Const DoneInXact As UShort = &H4
        Public Const DoneCount As UShort = &H10
        Public Const DoneAttn As UShort = &H20

        ' SQL_Latin1_General_CP1_CI_AS
        Public Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
        Public Const ServerName As String = "SQLSTANDIN"
#End Region

        Private ReadOnly _ms As New MemoryStream
        Private ReadOnly _w As BinaryWriter

        Public Sub New()
            _w = New BinaryWriter(_ms)
        End Sub

        Public ReadOnly Property Length As Long
            Get
                Return _ms.Length
            End Get
        End Property

        Public Function ToArray() As Byte()
            Return _ms.ToArray
        End Function

        Public Sub Clear()
            _ms.SetLength(0)
        End Sub

#Region " Primitives "
        Public Sub B(ByVal b As Byte)
            _w.Write(b)
        End Sub

        Public Sub U16(ByVal v As Integer)
            _w.Write(CUShort(v And &HFFFF))
        End Sub

        Public Sub Int(ByVal v As Integer)
            _w.Write(v)
        End Sub

        Public Sub [Long](ByVal v As Long)
            _w.Write(v)
        End Sub

        Public Sub Bytes(ByVal b() As Byte)
            _w.Write(b)
        End Sub

        Public Sub BVarChar(ByVal s As String)
            If s Is Nothing Then s = ""
            If s.Length > 255 Then s = s.Substring(0, 255)
            _w.Write(CByte(s.Length))
            _w.Write(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub UsVarChar(ByVal s As String)
            If s Is Nothing Then s = ""
            If s.Length > 65535 Then s = s.Substring(0, 65535)
            _w.Write(CUShort(s.Length))
            _w.Write(Encoding.Unicode.GetBytes(s))
        End Sub

        ' A token with a USHORT length: the body is written by fill.
        Private Sub WithLength(ByVal token As Byte, ByVal fill As Action(Of TokenWriter))
            Dim body As New TokenWriter
            fill(body)
            Dim b() As Byte = body.ToArray
            _w.Write(token)
            _w.Write(CUShort(b.Length))
            _w.Write(b)
        End Sub
#End Region

#Region " Tokens "
        Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
            WithLength(TokEnvChange, Sub(t)
                                         t.B(type)
                                         t.BVarChar(newValue)
                                         t.BVarChar(oldValue)
                                     End Sub)
        End Sub

        Public Sub EnvChangeBin(ByVal type As Byte, ByVal newValue() As Byte, ByVal oldValue() As Byte)
            WithLength(TokEnvChange, Sub(t)
                                         t.B(type)
                                         t.B(CByte(newValue.Length))
                                         t.Bytes(newValue)
                                         t.B(CByte(oldValue.Length))
                                         t.Bytes(oldValue)
                                     End Sub)
        End Sub

        Public Sub LoginAck()
            ' The acknowledgement always carries the same protocol and product version in this
            ' stub; SQL Server reports its own.
            WithLength(TokLoginAck, Sub(t)
                                        t.B(1)
                                        t.Bytes(New Byte() {&H74, &H0, &H0, &H4})   ' TDS 7.4
                                        t.BVarChar("Microsoft SQL Server")
                                        t.Bytes(New Byte() {15, 0, &H7, &HD0})      ' 15.0.2000
                                    End Sub)
        End Sub

        Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
            _w.Write(token)
            U16(status)
            U16(curCmd)
            _w.Write(count)
        End Sub

        Public Sub Message(ByVal token As Byte, ByVal number As Integer, ByVal state As Byte, ByVal cls As Byte, ByVal text As String)
            WithLength(token, Sub(t)
                                  t.Int(number)
                                  t.B(state)
                                  t.B(cls)
                                  t.UsVarChar(text)
                                  ' The server name is fixed, the procedure name is empty and the
                                  ' line number is always 1 here; SQL Server sends its own name
                                  ' and the line that raised the message.
                                  t.BVarChar(ServerName)
                                  t.BVarChar("")
                                  t.Int(1)
                              End Sub)
        End Sub

        Public Sub ReturnStatus(ByVal v As Integer)
            _w.Write(TokReturnStatus)
            _w.Write(v)
        End Sub
#End Region

#Region " Result sets "
        Public Sub ColMetadata(ByVal rs As ResultSet)
            _w.Write(TokColMetadata)
            U16(rs.Columns.Count)
            For Each c As ResultColumn In rs.Columns
                Int(0)                  ' user type
                ' Every column is flagged nullable and given user type 0 in this stub, whatever
                ' its definition; SQL Server reports each column's own nullability.
                U16(&H1)             ' nullable
                Select Case c.Kind
                    Case ColKind.Int1 : B(&H26) : B(1)
                    Case ColKind.Int2 : B(&H26) : B(2)
                    Case ColKind.Int4 : B(&H26) : B(4)
                    Case ColKind.Int8 : B(&H26) : B(8)
                    Case ColKind.Bit : B(&H68) : B(1)
                    Case ColKind.Float : B(&H6D) : B(8)
                    ' Decimal columns always get length 17 here, whatever their precision; SQL
                    ' Server sizes this field by the column's precision.
                    Case ColKind.Dec : B(&H6A) : B(17) : B(c.Prec) : B(c.Scale)
                    Case ColKind.DateTime : B(&H6F) : B(8)
                    Case ColKind.Guid : B(&H24) : B(16)
                    Case ColKind.VarBinary : B(&HA5) : U16(&HFFFF)
                    Case Else
                        B(&HE7)
                        ' Non-max strings are always declared 8000 bytes long and given one fixed
                        ' collation; SQL Server sends the column's declared length and its own
                        ' collation.
                        U16(If(c.IsMax, &HFFFF, 8000))
                        Bytes(Collation)
                End Select
                BVarChar(c.Name)
            Next
        End Sub

        Public Sub Row(ByVal rs As ResultSet, ByVal values() As Object)
            _w.Write(TokRow)
            For i As Integer = 0 To rs.Columns.Count - 1
                Dim c As ResultColumn = rs.Columns(i)
                Dim v As Object = values(i)
                Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
                Select Case c.Kind
                    Case ColKind.Int1
                        If isNull Then B(0) Else B(1) : B(CByte(v))
                    Case ColKind.Int2
                        If isNull Then B(0) Else B(2) : _w.Write(CShort(v))
                    Case ColKind.Int4
                        If isNull Then B(0) Else B(4) : _w.Write(CInt(v))
                    Case ColKind.Int8
                        If isNull Then B(0) Else B(8) : _w.Write(CLng(v))
                    Case ColKind.Bit
                        If isNull Then B(0) Else B(1) : B(If(CBool(v), CByte(1), CByte(0)))
                    Case ColKind.Float
                        If isNull Then B(0) Else B(8) : _w.Write(CDbl(v))
                    Case ColKind.Dec
                        If isNull Then
                            B(0)
                        Else
                            Dim d As Decimal = CDec(v)
                            B(17)
                            B(If(d < 0, CByte(0), CByte(1)))
                            Dim digits As String = Math.Abs(d).ToString("F" & c.Scale, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
                            Dim mag() As Byte = BigInteger.Parse(digits, Globalization.CultureInfo.InvariantCulture).ToByteArray
                            Dim buf(15) As Byte
                            Array.Copy(mag, buf, Math.Min(16, mag.Length))
                            Bytes(buf)
                        End If
                    Case ColKind.DateTime
                        If isNull Then
                            B(0)
                        Else
                            Dim d As DateTime = CDate(v)
                            Dim days As Integer = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                            Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0R / TimeSpan.TicksPerSecond))
                            If ticks >= 25920000L Then days += 1 : ticks = 0
                            B(8)
                            _w.Write(days)
                            _w.Write(CUInt(ticks))
                        End If
                    Case ColKind.Guid
                        If isNull Then B(0) Else B(16) : Bytes(DirectCast(v, Guid).ToByteArray)
                    Case ColKind.VarBinary
                        If isNull Then Plp(Nothing) Else Plp(DirectCast(v, Byte()))
                    Case Else
                        If isNull Then
                            If c.IsMax Then Plp(Nothing) Else U16(&HFFFF)
                        Else
                            Dim b() As Byte = Encoding.Unicode.GetBytes(CStr(v))
                            If c.IsMax Then
                                Plp(b)
                            Else
                                U16(b.Length)
                                Bytes(b)
                            End If
                        End If
                End Select
            Next
        End Sub

        Private Sub Plp(ByVal b() As Byte)
            If b Is Nothing Then
                _w.Write(&HFFFFFFFFFFFFFFFFUL)
                Return
            End If
            _w.Write(CULng(b.Length))
            If b.Length > 0 Then
                _w.Write(CUInt(b.Length))
                _w.Write(b)
            End If
            _w.Write(0UI)
        End Sub
#End Region

    End Class

End Namespace
