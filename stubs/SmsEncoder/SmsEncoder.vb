' Stand-in for the third-party SMS PDU encoder (namespace SMS.Encoder: SMS, ConcatenatedShortMessage), which no
' registry serves. It builds SMS-SUBMIT PDUs as in 3GPP TS 23.040 / 23.038: GSM 7-bit default alphabet or UCS2,
' and concatenated messages with a user data header (IEI 00, 8-bit reference). Only the members the callers use.
' This file is linked into each project that uses it, so it sits under that project's root namespace
' (SMS_App.SMS.Encoder in 002_SMSApp, SMSQueue.SMS.Encoder in 012_SMSQueue).
Imports System.Text

Namespace SMS.Encoder

    ''' <summary>One SMS-SUBMIT message; GetSMSPDUCode gives its PDU as hex text, service centre part first.</summary>
    Public Class SMS

#Region "Enums"
        ''' <summary>TP-DCS: the value is the octet written into the PDU.</summary>
        Public Enum ENUM_TP_DCS As Byte
            DefaultAlphabet = &H0
            UCS2 = &H8
        End Enum

        ''' <summary>TP-VP in relative form: the value is the octet written into the PDU (255 = 63 weeks).</summary>
        Public Enum ENUM_TP_VALID_PERIOD As Byte
            Maximum = &HFF
        End Enum

        ''' <summary>TP-SRR: whether a status report is asked for.</summary>
        Public Enum ENUM_TP_SRI As Byte
            No_SMS_Report = 0
            Request_SMS_Report = 1
        End Enum
#End Region

#Region "Properties"
        Public Property ServiceCenterNumber As String = ""
        Public Property TP_Status_Report_Request As ENUM_TP_SRI = ENUM_TP_SRI.No_SMS_Report
        Public Property TP_Destination_Address As String = ""
        Public Property TP_Data_Coding_Scheme As ENUM_TP_DCS = ENUM_TP_DCS.DefaultAlphabet
        Public Property TP_Message_Reference As Byte = 0
        Public Property TP_Validity_Period As ENUM_TP_VALID_PERIOD = ENUM_TP_VALID_PERIOD.Maximum
        Public Property TP_User_Data As String = ""
#End Region

#Region "GSM 7-bit alphabet"
        ' GSM 03.38 default alphabet, indexed by septet value (&H1B is the escape to the extension table).
        Protected Const GSM7Default As String = "@£$¥èéùìòÇ" & vbLf & "Øø" & vbCr & "ÅåΔ_ΦΓΛΩΠΨΣΘΞ" & ChrW(27) & "ÆæßÉ !""#¤%&'()*+,-./0123456789:;<=>?" &
                                                 "¡ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÑÜ§¿abcdefghijklmnopqrstuvwxyzäöñüà"
#End Region

#Region "Public methods"
        ''' <summary>The whole message as one PDU (hex text).</summary>
        Public Function GetSMSPDUCode() As String
            Return BuildPDU(Nothing, TP_User_Data)
        End Function
#End Region

#Region "Encoding"
        ''' <summary>Builds one PDU; Header is the user data header (without its length octet) or Nothing.</summary>
        Protected Function BuildPDU(ByVal Header As Byte(), ByVal Text As String) As String
            Dim sb As New StringBuilder
            sb.Append(EncodeServiceCenter(ServiceCenterNumber))

            ' First octet: TP-MTI 01 (SUBMIT), TP-VPF 10 (relative), TP-SRR, TP-UDHI.
            Dim firstOctet As Integer = &H11
            If TP_Status_Report_Request = ENUM_TP_SRI.Request_SMS_Report Then firstOctet = firstOctet Or &H20
            If Header IsNot Nothing Then firstOctet = firstOctet Or &H40
            sb.Append(firstOctet.ToString("X2"))
            sb.Append(TP_Message_Reference.ToString("X2"))

            Dim dest As String = DigitsOf(TP_Destination_Address)
            sb.Append(dest.Length.ToString("X2"))
            sb.Append("91")
            sb.Append(SwapSemiOctets(dest))

            sb.Append("00") ' TP-PID
            sb.Append(CByte(TP_Data_Coding_Scheme).ToString("X2"))
            sb.Append(CByte(TP_Validity_Period).ToString("X2"))

            Dim headerLength As Integer = 0
            If Header IsNot Nothing Then headerLength = Header.Length + 1

            If TP_Data_Coding_Scheme = ENUM_TP_DCS.UCS2 Then
                Dim body As Byte() = Encoding.BigEndianUnicode.GetBytes(Text)
                sb.Append((headerLength + body.Length).ToString("X2"))
                If Header IsNot Nothing Then sb.Append((headerLength - 1).ToString("X2")).Append(ToHex(Header))
                sb.Append(ToHex(body))
            Else
                Dim septets As List(Of Byte) = ToSeptets(Text)
                ' The header takes whole septets; fill bits pad it to a septet boundary.
                Dim headerSeptets As Integer = CInt(Math.Ceiling(headerLength * 8 / 7))
                sb.Append((headerSeptets + septets.Count).ToString("X2"))
                Dim packed As New List(Of Byte)
                If Header IsNot Nothing Then
                    packed.Add(CByte(Header.Length))
                    packed.AddRange(Header)
                End If
                packed.AddRange(PackSeptets(septets, headerSeptets * 7 - headerLength * 8))
                sb.Append(ToHex(packed.ToArray))
            End If

            Return sb.ToString
        End Function

        ''' <summary>The text as GSM default alphabet septets; extension characters take two, others become '?'.</summary>
        Protected Shared Function ToSeptets(ByVal Text As String) As List(Of Byte)
            Dim result As New List(Of Byte)
            For Each c As Char In Text
                Dim i As Integer = GSM7Default.IndexOf(c)
                If i >= 0 AndAlso i <> &H1B Then
                    result.Add(CByte(i))
                Else
                    Dim e As Integer = ExtensionIndex(c)
                    If e >= 0 Then
                        result.Add(&H1B)
                        result.Add(CByte(e))
                    Else
                        result.Add(CByte(GSM7Default.IndexOf("?"c)))
                    End If
                End If
            Next
            Return result
        End Function

        Private Shared Function ExtensionIndex(ByVal c As Char) As Integer
            Select Case c
                Case "^"c : Return &H14
                Case "{"c : Return &H28
                Case "}"c : Return &H29
                Case "\"c : Return &H2F
                Case "["c : Return &H3C
                Case "~"c : Return &H3D
                Case "]"c : Return &H3E
                Case "|"c : Return &H40
                Case "€"c : Return &H65
                Case ControlChars.FormFeed : Return &HA
            End Select
            Return -1
        End Function

        ''' <summary>Packs septets into octets, least significant bit first, after FillBits zero bits.</summary>
        Protected Shared Function PackSeptets(ByVal Septets As List(Of Byte), ByVal FillBits As Integer) As Byte()
            Dim totalBits As Integer = FillBits + Septets.Count * 7
            Dim result(CInt(Math.Ceiling(totalBits / 8)) - 1) As Byte
            Dim bit As Integer = FillBits
            For Each s As Byte In Septets
                For b As Integer = 0 To 6
                    If (s And (1 << b)) <> 0 Then result(bit \ 8) = CByte(result(bit \ 8) Or (1 << (bit Mod 8)))
                    bit += 1
                Next
            Next
            Return result
        End Function

        ''' <summary>Length octet, type of address 91 (international) and the number in semi-octets; "00" when empty.</summary>
        Protected Shared Function EncodeServiceCenter(ByVal Number As String) As String
            Dim digits As String = DigitsOf(Number)
            If digits.Length = 0 Then Return "00"
            Dim semi As String = SwapSemiOctets(digits)
            Return (semi.Length \ 2 + 1).ToString("X2") & "91" & semi
        End Function

        Protected Shared Function DigitsOf(ByVal Number As String) As String
            If Number Is Nothing Then Return ""
            Return Number.Trim.TrimStart("+"c)
        End Function

        ''' <summary>"9891100500" gives "8919010005"; an odd count is padded with F.</summary>
        Protected Shared Function SwapSemiOctets(ByVal Digits As String) As String
            If Digits.Length Mod 2 = 1 Then Digits &= "F"
            Dim sb As New StringBuilder
            For i As Integer = 0 To Digits.Length - 1 Step 2
                sb.Append(Digits(i + 1)).Append(Digits(i))
            Next
            Return sb.ToString
        End Function

        Protected Shared Function ToHex(ByVal Data As Byte()) As String
            Return BitConverter.ToString(Data).Replace("-", "")
        End Function
#End Region

    End Class

    ''' <summary>A text longer than one SMS: GetEMSPDUCode gives one PDU per part, each with a concatenation header.</summary>
    Public Class ConcatenatedShortMessage
        Inherits SMS

        Private Shared ReferenceCounter As Integer = New Random().Next(0, 256)

#Region "Public methods"
        ''' <summary>One PDU per part: 67 UCS2 characters or 153 septets each, with IEI 00 (reference, count, number).</summary>
        Public Function GetEMSPDUCode() As String()
            Dim parts As New List(Of String)
            If TP_Data_Coding_Scheme = ENUM_TP_DCS.UCS2 Then
                Dim i As Integer = 0
                While i < TP_User_Data.Length
                    Dim n As Integer = Math.Min(67, TP_User_Data.Length - i)
                    ' A surrogate pair stays in one part.
                    If n = 67 AndAlso Char.IsHighSurrogate(TP_User_Data(i + n - 1)) Then n -= 1
                    parts.Add(TP_User_Data.Substring(i, n))
                    i += n
                End While
            Else
                Dim current As New StringBuilder
                Dim count As Integer = 0
                For Each c As Char In TP_User_Data
                    Dim size As Integer = ToSeptets(c.ToString).Count
                    If count + size > 153 Then
                        parts.Add(current.ToString)
                        current.Clear()
                        count = 0
                    End If
                    current.Append(c)
                    count += size
                Next
                parts.Add(current.ToString)
            End If

            Dim reference As Byte
            SyncLock GetType(ConcatenatedShortMessage)
                ReferenceCounter = (ReferenceCounter + 1) Mod 256
                reference = CByte(ReferenceCounter)
            End SyncLock

            Dim result(parts.Count - 1) As String
            For p As Integer = 0 To parts.Count - 1
                result(p) = BuildPDU(New Byte() {&H0, &H3, reference, CByte(parts.Count), CByte(p + 1)}, parts(p))
            Next
            Return result
        End Function
#End Region

    End Class

End Namespace
