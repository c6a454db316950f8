' Stand-in for a GSM modem on a serial port (a device). socat links one end of a pseudo-terminal under a serial port
' name and runs this program on the other end (its standard input and output). It answers AT commands with OK,
' AT+CMGS=<length> with "> ", takes the PDU up to Ctrl-Z, decodes it (3GPP TS 23.040 SMS-SUBMIT: GSM 7-bit, 8-bit or
' UCS2, concatenated parts) and answers +CMGS: <reference>. Each whole message is logged as: time, number, text.
Imports System.IO
Imports System.Text

Namespace GsmModem

    Module Program

#Region "Fields"
        Private LogPath As String = "gsmmodem.log"
        Private Output As Stream
        Private MessageReference As Integer = 0
        ' Parts of concatenated messages not yet complete, by number and reference.
        Private ReadOnly Pending As New Dictionary(Of String, String())
#End Region

        Sub Main(ByVal args As String())
            If args.Length > 0 Then LogPath = args(0)
            Dim input As Stream = Console.OpenStandardInput()
            Output = Console.OpenStandardOutput()

            Dim line As New StringBuilder
            Dim pdu As New StringBuilder
            Dim pduLength As Integer = -1 ' the length given by AT+CMGS; -1 while in command mode
            Dim buffer(4095) As Byte
            Do
                Dim n As Integer = input.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                For i As Integer = 0 To n - 1
                    Dim c As Char = ChrW(buffer(i))
                    If pduLength >= 0 Then
                        Select Case buffer(i)
                            Case 26 ' Ctrl-Z sends
                                Reply(SendPDU(pdu.ToString, pduLength))
                                pdu.Clear()
                                pduLength = -1
                            Case 27 ' Esc cancels
                                Reply(vbCrLf & "OK" & vbCrLf)
                                pdu.Clear()
                                pduLength = -1
                            Case Else
                                If Uri.IsHexDigit(c) Then pdu.Append(c)
                        End Select
                    ElseIf c = vbCr OrElse c = vbLf Then
                        If line.Length > 0 Then pduLength = Command(line.ToString.Trim)
                        line.Clear()
                    Else
                        line.Append(c)
                    End If
                Next
            Loop
        End Sub

#Region "AT commands"
        ''' <summary>Answers one command line; returns the PDU length when AT+CMGS starts a PDU, else -1.</summary>
        Private Function Command(ByVal Line As String) As Integer
            Dim cmd As String = Line.ToUpperInvariant
            If cmd.StartsWith("AT+CMGS=") Then
                Dim length As Integer
                If Integer.TryParse(cmd.Substring(8).Trim, length) AndAlso length > 0 Then
                    Reply(vbCrLf & "> ")
                    Return length
                End If
                Reply(vbCrLf & "ERROR" & vbCrLf)
            ElseIf cmd.StartsWith("AT") Then
                Reply(vbCrLf & "OK" & vbCrLf)
            Else
                Reply(vbCrLf & "ERROR" & vbCrLf)
            End If
            Return -1
        End Function

        ''' <summary>Decodes and logs one PDU; the answer is +CMGS with the message reference, or a +CMS ERROR.</summary>
        Private Function SendPDU(ByVal Hex As String, ByVal Length As Integer) As String
            Try
                Dim data As Byte() = HexToBytes(Hex)
                ' AT+CMGS names the length without the service centre part.
                If data.Length - data(0) - 1 <> Length Then
                    Log("length " & Length & " does not fit PDU " & Hex)
                    Return vbCrLf & "+CMS ERROR: 304" & vbCrLf
                End If
                Collect(SubmitPdu.Decode(data))
                MessageReference = (MessageReference + 1) Mod 256
                Return vbCrLf & "+CMGS: " & MessageReference & vbCrLf & vbCrLf & "OK" & vbCrLf
            Catch ex As Exception
                Log("bad PDU " & Hex & " : " & ex.Message)
                Return vbCrLf & "+CMS ERROR: 304" & vbCrLf
            End Try
        End Function

        ''' <summary>Logs a single message at once, and a concatenated one when its last part has come.</summary>
        Private Sub Collect(ByVal sms As SubmitPdu)
            If sms.PartCount <= 1 Then
                Log(sms.Number & vbTab & sms.Text)
                Return
            End If
            Dim key As String = sms.Number & "/" & sms.PartReference
            If Not Pending.ContainsKey(key) Then Pending(key) = New String(sms.PartCount - 1) {}
            Dim parts As String() = Pending(key)
            If sms.PartNumber >= 1 AndAlso sms.PartNumber <= parts.Length Then parts(sms.PartNumber - 1) = sms.Text
            If parts.All(Function(p) p IsNot Nothing) Then
                Pending.Remove(key)
                Log(sms.Number & vbTab & String.Concat(parts))
            End If
        End Sub

        Private Sub Reply(ByVal Text As String)
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(Text)
            Output.Write(bytes, 0, bytes.Length)
            Output.Flush()
        End Sub

        Private Sub Log(ByVal Text As String)
            File.AppendAllText(LogPath, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Text.Replace(vbCr, "\r").Replace(vbLf, "\n") & vbLf, New UTF8Encoding(False))
        End Sub

        Private Function HexToBytes(ByVal Hex As String) As Byte()
            Dim result(Hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To result.Length - 1
                result(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16)
            Next
            Return result
        End Function
#End Region

    End Module

End Namespace
