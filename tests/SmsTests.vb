Imports System.Text
Imports Xunit

' 002/012: SMS text is sent to the GSM modem as SMS-SUBMIT PDUs (3GPP TS 23.040) made by SMS.Encoder.
Public Class SmsTests

    ' The fields of one SMS-SUBMIT PDU as the modem reads them.
    Private Class Pdu
        Public SmscHex, DestHex As String
        Public FirstOctet, Dcs, Vp, Udl As Integer
        Public Header, Body As Byte()
        Public TpduOctets As Integer ' what AT+CMGS=<length> must name

        ''' <summary>
        ''' Expects a whole PDU as hex with no separators, two characters per octet. The first octet
        ''' gives the length of the service-centre part, so the TPDU begins at b(0)+1 and TpduOctets
        ''' counts everything after it.
        ''' </summary>
        Public Sub New(ByVal hex As String)
            Dim b As Byte() = Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
            SmscHex = hex.Substring(0, (b(0) + 1) * 2)
            Dim p As Integer = b(0) + 1
            TpduOctets = b.Length - p
            FirstOctet = b(p) : p += 2                          ' first octet, TP-MR
            ' The destination length counts digits, not octets, so it is halved rounding up and
            ' its own length and type octets are added: 12 digits give 2 + 13 \ 2 = 8 octets, the
            ' 16 hex characters checked in the first test.
            Dim destOctets As Integer = 2 + (b(p) + 1) \ 2
            DestHex = hex.Substring(p * 2, destOctets * 2) : p += destOctets
            p += 1                                              ' TP-PID
            Dcs = b(p) : Vp = b(p + 1) : Udl = b(p + 2) : p += 3
            ' Bit 6 of the first octet flags a user data header. The header's first octet is its
            ' length, so the header spans that many octets plus one, for example 5 + 1 = 6 for a
            ' concatenation header.
            Dim h As Integer = If((FirstOctet And &H40) <> 0, b(p) + 1, 0)
            Header = b.Skip(p).Take(h).ToArray()
            Body = b.Skip(p + h).ToArray()
        End Sub
    End Class

    ''' <summary>
    ''' Takes Object, so the property sets are late-bound and the same settings go onto both the
    ''' single SMS and the ConcatenatedShortMessage used below.
    ''' </summary>
    Private Shared Sub Prepare(ByVal msg As Object, ByVal text As String, ByVal dcs As SMS.Encoder.SMS.ENUM_TP_DCS)
        msg.ServiceCenterNumber = "9891100500"
        msg.TP_Status_Report_Request = SMS.Encoder.SMS.ENUM_TP_SRI.Request_SMS_Report
        msg.TP_Destination_Address = "989121234567"
        msg.TP_Data_Coding_Scheme = dcs
        msg.TP_Message_Reference = 0
        msg.TP_Validity_Period = SMS.Encoder.SMS.ENUM_TP_VALID_PERIOD.Maximum
        msg.TP_User_Data = text
    End Sub

    <Fact>
    Public Sub EncodesShortPersianTextAsOneUcs2Pdu()
        Dim text As String = "سلام، پیامک آزمایشی"
        Dim msg As New SMS.Encoder.SMS
        Prepare(msg, text, SMS.Encoder.SMS.ENUM_TP_DCS.UCS2)
        Dim hex As String = msg.GetSMSPDUCode()
        Dim pdu As New Pdu(hex)

        Assert.Equal("06918919015000", pdu.SmscHex)      ' 6 octets, international, 98 91 10 05 00 swapped
        Assert.Equal(&H31, pdu.FirstOctet)                      ' SUBMIT, relative validity, status report asked
        Assert.Equal("0C91891912325476", pdu.DestHex)           ' 12 digits, international
        Assert.Equal(&H8, pdu.Dcs)
        Assert.Equal(&HFF, pdu.Vp)
        ' For UCS2 the data length is in octets, two per character, and the body reads back as
        ' big-endian UTF-16.
        Assert.Equal(text.Length * 2, pdu.Udl)
        Assert.Equal(text, Encoding.BigEndianUnicode.GetString(pdu.Body))
        ' The callers' AT+CMGS length: the PDU less its service-centre part.
        Assert.Equal(pdu.TpduOctets, CInt((hex.Length - Val("&H" & Mid(hex, 1, 2)) * 2 - 2) / 2))
    End Sub

    <Fact>
    Public Sub SplitsLongPersianTextIntoConcatenatedParts()
        Dim text As String = String.Concat(Enumerable.Repeat("این یک پیامک بلند فارسی است. ", 6))   ' 174 characters
        Dim msg As New SMS.Encoder.ConcatenatedShortMessage
        Prepare(msg, text, SMS.Encoder.SMS.ENUM_TP_DCS.UCS2)
        Dim parts As Pdu() = msg.GetEMSPDUCode().Select(Function(h) New Pdu(h)).ToArray()

        ' With a 6-octet header, each part carries (140 - 6) / 2 = 67 characters, so 174
        ' characters split as 67 + 67 + 40.
        Assert.Equal(3, parts.Length)                           ' 67 + 67 + 40 characters
        Dim joined As New StringBuilder
        For i As Integer = 0 To parts.Length - 1
            Dim p As Pdu = parts(i)
            Assert.Equal(&H71, p.FirstOctet)                    ' user data header present
            ' Concatenation element: header length 5, element 0, length 3, then a reference that
            ' every part must share with the first, 3 parts in all, and this part's 1-based
            ' number.
            Assert.Equal(New Byte() {5, 0, 3, parts(0).Header(3), 3, CByte(i + 1)}, p.Header)
            Assert.Equal(p.Header.Length + p.Body.Length, p.Udl)
            ' 140 octets is the most user data one PDU can hold.
            Assert.True(p.Udl <= 140)
            joined.Append(Encoding.BigEndianUnicode.GetString(p.Body))
        Next
        Assert.Equal(text, joined.ToString)
    End Sub

    <Fact>
    Public Sub PacksDefaultAlphabetIntoSeptets()
        Dim msg As New SMS.Encoder.SMS
        Prepare(msg, "hellohello", SMS.Encoder.SMS.ENUM_TP_DCS.DefaultAlphabet)
        Dim pdu As New Pdu(msg.GetSMSPDUCode())

        Assert.Equal(0, pdu.Dcs)
        ' Default-alphabet data length counts 7-bit characters, so 10 characters pack into 70
        ' bits, which is 9 octets of body.
        Assert.Equal(10, pdu.Udl)                               ' septets
        Assert.Equal("E8329BFD4697D9EC37", BitConverter.ToString(pdu.Body).Replace("-", ""))
    End Sub

    <Fact>
    Public Sub LongDefaultAlphabetPartsLeaveRoomForTheHeader()
        Dim msg As New SMS.Encoder.ConcatenatedShortMessage
        Prepare(msg, New String("a"c, 200), SMS.Encoder.SMS.ENUM_TP_DCS.DefaultAlphabet)
        Dim parts As Pdu() = msg.GetEMSPDUCode().Select(Function(h) New Pdu(h)).ToArray()

        ' 200 characters at 153 per part leave 47 characters for the second part.
        Assert.Equal(2, parts.Length)
        Assert.Equal(7 + 153, parts(0).Udl)                     ' 6 header octets take 7 septets, then 153 of text
        Assert.Equal(&HC2, parts(0).Body(0))                    ' 'a' after one fill bit
        Assert.Equal(7 + 47, parts(1).Udl)
    End Sub

End Class
