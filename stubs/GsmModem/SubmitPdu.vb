' Part of the GSM modem stand-in: reads an SMS-SUBMIT PDU (3GPP TS 23.040) as a modem would before sending it.
Imports System.Text

Namespace GsmModem

    ''' <summary>The fields of one SMS-SUBMIT PDU that the modem stand-in logs.</summary>
    Public Class SubmitPdu

#Region "Properties"
        Public Property Number As String = ""
        Public Property Text As String = ""
        Public Property PartReference As Integer = 0
        Public Property PartCount As Integer = 1
        Public Property PartNumber As Integer = 1
#End Region

        ' GSM 03.38 default alphabet by septet value, and the extension table after the escape (&H1B).
        Private Const GSM7 As String = "@£$¥èéùìòÇ" & vbLf & "Øø" & vbCr & "ÅåΔ_ΦΓΛΩΠΨΣΘΞ" & ChrW(27) & "ÆæßÉ !""#¤%&'()*+,-./0123456789:;<=>?" &
                                       "¡ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÑÜ§¿abcdefghijklmnopqrstuvwxyzäöñüà"

        ''' <summary>Decodes a PDU that starts with the service centre part.</summary>
        Public Shared Function Decode(ByVal Data As Byte()) As SubmitPdu
            Dim sms As New SubmitPdu
            Dim p As Integer = 1 + Data(0)           ' skip the service centre part
            Dim firstOctet As Integer = Data(p) : p += 1
            If (firstOctet And 3) <> 1 Then Throw New FormatException("not an SMS-SUBMIT")
            Dim hasHeader As Boolean = (firstOctet And &H40) <> 0
            Dim vpf As Integer = (firstOctet >> 3) And 3
            p += 1                                   ' TP-MR

            Dim digits As Integer = Data(p) : p += 1
            Dim toa As Integer = Data(p) : p += 1
            Dim number As New StringBuilder
            For i As Integer = 0 To (digits + 1) \ 2 - 1
                number.Append((Data(p + i) And &HF).ToString("X")).Append((Data(p + i) >> 4).ToString("X"))
            Next
            p += (digits + 1) \ 2
            ' An alphanumeric address (type of number 5, so toa And &H70 = &H50) comes out here as
            ' the swapped hex digits of its packed septets. TS 23.040 instead reads that field as
            ' GSM 7-bit text. Only type 1 gets the plus sign.
            sms.Number = If((toa And &H70) = &H10, "+", "") & number.ToString.Substring(0, digits)

            p += 1                                   ' TP-PID
            Dim dcs As Integer = Data(p) : p += 1
            If vpf = 2 Then p += 1 Else If vpf <> 0 Then p += 7

            Dim udl As Integer = Data(p) : p += 1
            Dim ud(Data.Length - p - 1) As Byte
            Array.Copy(Data, p, ud, 0, ud.Length)

            Dim headerOctets As Integer = 0
            If hasHeader Then
                headerOctets = ud(0) + 1
                Dim h As Integer = 1
                While h < headerOctets
                    Dim iei As Integer = ud(h), ieLength As Integer = ud(h + 1)
                    If iei = &H0 Then
                        sms.PartReference = ud(h + 2) : sms.PartCount = ud(h + 3) : sms.PartNumber = ud(h + 4)
                    ElseIf iei = &H8 Then
                        sms.PartReference = ud(h + 2) * 256 + ud(h + 3) : sms.PartCount = ud(h + 4) : sms.PartNumber = ud(h + 5)
                    End If
                    h += 2 + ieLength
                End While
            End If

            Dim alphabet As Integer = If((dcs And &HC0) = 0, (dcs >> 2) And 3, 0)
            Select Case alphabet
                Case 2 ' UCS2
                    sms.Text = Encoding.BigEndianUnicode.GetString(ud, headerOctets, udl - headerOctets)
                Case 1 ' 8-bit data
                    sms.Text = Encoding.GetEncoding(28591).GetString(ud, headerOctets, udl - headerOctets)
                Case Else ' GSM 7-bit: udl counts septets, the header and its fill bits included
                    Dim headerSeptets As Integer = CInt(Math.Ceiling(headerOctets * 8 / 7))
                    Dim text As New StringBuilder
                    Dim escape As Boolean = False
                    For s As Integer = headerSeptets To udl - 1
                        Dim septet As Integer = 0
                        For b As Integer = 0 To 6
                            Dim bit As Integer = s * 7 + b
                            If (ud(bit \ 8) And (1 << (bit Mod 8))) <> 0 Then septet = septet Or (1 << b)
                        Next
                        If escape Then
                            text.Append(Extension(septet))
                            escape = False
                        ElseIf septet = &H1B Then
                            escape = True
                        Else
                            text.Append(GSM7(septet))
                        End If
                    Next
                    sms.Text = text.ToString
            End Select
            Return sms
        End Function

        Private Shared Function Extension(ByVal Septet As Integer) As String
            Select Case Septet
                Case &H14 : Return "^"
                Case &H28 : Return "{"
                Case &H29 : Return "}"
                Case &H2F : Return "\"
                Case &H3C : Return "["
                Case &H3D : Return "~"
                Case &H3E : Return "]"
                Case &H40 : Return "|"
                Case &H65 : Return "€"
                Case &HA : Return vbFormFeed
            End Select
            Return " "
        End Function

    End Class

End Namespace
