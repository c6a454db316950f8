''' <summary>
''' Sends a text message through a GSM modem on a serial port, using AT commands in PDU mode. On
''' send, Validating_ checks the inputs, SetAndOpenComPort reopens the chosen port, GetPDU builds
''' one PDU or, for long text, several concatenated ones, and btnSend_Click writes each one with
''' AT+CMGS and the Ctrl+Z terminator. Modem replies are gathered into txtResult right after each
''' command and also by TimerReadPort, and txtResult_TextChanged updates the status label once a
''' +CMGS: reply appears. SMSObject is held as Object, so the single and concatenated encoder
''' classes share one late-bound code path.
''' </summary>
Public Class FrmSendSMS

    Private SMSObject As Object


    Private Sub ThisForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed 'When user close window
        SaveSettings()
    End Sub

    Private Sub ThisForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FormLoadEvents()
    End Sub

    Private Sub ThisForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

    End Sub

    Private Sub cboLanguage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLanguage.SelectedIndexChanged
        ' Index 0 gives the right-to-left layout with a 70-character hint, and index 1 gives
        ' left-to-right with a 140-character hint. Any other index leaves both unchanged.
        Select Case cboLanguage.SelectedIndex
            Case 0
                lblLanguageMoreInfo.Text = "حداکثر طول هر پیامک فارسی : 70 کاراکتر"
                txtUserData.RightToLeft = Windows.Forms.RightToLeft.Yes
            Case 1
                lblLanguageMoreInfo.Text = "حداکثر طول هر پیامک انگلیسی : 140 کاراکتر"
                txtUserData.RightToLeft = Windows.Forms.RightToLeft.No
        End Select
    End Sub

    Private Sub txtUserData_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserData.TextChanged
        ' Shows the raw character count, not the number of parts or octets.
        lblMessageLength.Text = txtUserData.Text.Length.ToString
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Try
            ' Validating_ has already shown the error and focused the field, so this returns
            ' quietly.
            If Not Validating_() Then
                Exit Sub
            End If

            txtResult.Text = ""
            lblResult.Text = ""

            SetAndOpenComPort()
            ' SetAndOpenComPort only shows open failures in a message box, so the port state is
            ' checked here instead.
            If Not SerialPort1.IsOpen Then Exit Sub

            Dim objSMS As New SMS_App.SMS.Encoder.SMS
            Dim strPdu As String = ""
            Dim strPduLen As String = ""
            Dim arPdu() As String

            ' For this call the text is always encoded as UCS2 with maximum validity and a status
            ' report requested. The recipient is converted to international digits first.
            arPdu = GetPDU(cboFrom.Text.Trim, MobileNumberToGSMFormat(txtTO.Text.Trim), SMS_App.SMS.Encoder.SMS.ENUM_TP_DCS.UCS2, SMS_App.SMS.Encoder.SMS.ENUM_TP_VALID_PERIOD.Maximum, 0, True, txtUserData.Text)

            If arPdu.Length > 0 Then
                For i As Integer = LBound(arPdu) To UBound(arPdu)
                    strPdu = arPdu(i)
                    If strPdu.Trim.Length > 0 Then
                        ' AT+CMGS expects the octet count without the service-centre part, whose
                        ' octet length is the first hex byte. Example: a 60-character PDU starting
                        ' "07" gives (60 - 14 - 2) / 2 = 22.
                        strPduLen = CStr((arPdu(i).Length - Val("&H" & Mid$(arPdu(i), 1, 2)) * 2 - 2) / 2)
                        strPduLen = strPduLen.Trim
                    End If
                    ' Mode, storage and character set are sent again before every part, not just
                    ' once.
                    SerialPort1.Write("AT+CMGF=0" & vbCrLf)
                    txtResult.AppendText(SerialPort1.ReadExisting())

                    SerialPort1.Write("AT+CPMS=""MT""" & vbCrLf)
                    txtResult.AppendText(SerialPort1.ReadExisting())

                    SerialPort1.Write("AT+CSCS=""UCS2""" & vbCrLf)
                    txtResult.AppendText(SerialPort1.ReadExisting())

                    ' AT+CMGS ends with CR only, and the modem must answer with ">" before the PDU
                    ' body may be written.
                    SerialPort1.Write("AT+CMGS=" & strPduLen & vbCr)
                    txtResult.AppendText(ReadUntilPrompt())

                    ' ChrW(26) (Ctrl+Z) tells the modem that the PDU body is complete and should
                    ' be sent.
                    SerialPort1.Write(strPdu & ChrW(26))
                    txtResult.AppendText(SerialPort1.ReadExisting())

                    ' Pauses between parts. The same value is also used as the prompt timeout in
                    ' ReadUntilPrompt.
                    Threading.Thread.Sleep(Convert.ToInt32(nudSleepBetweenMultipartSMS.Value))

                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        Try
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TimerReadPort_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerReadPort.Tick
        Try
            ' Picks up replies that arrive after btnSend_Click's immediate reads, such as the
            ' +CMGS: confirmation. Errors, for example from a closed port, are ignored so the
            ' timer keeps ticking.
            Dim str As String = SerialPort1.ReadExisting()

            If str.Trim.Length > 0 Then
                txtResult.AppendText(str & vbCrLf)
            End If
    
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtResult_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtResult.TextChanged
        Try
            ' Any reply containing "+CMGS:" marks success; the label is cleared only when a new
            ' send starts.
            If txtResult.Text.Contains("+CMGS:") Then
                lblResult.Text = "پیام با موفقیت ارسال شد"
            End If
        Catch ex As Exception

        End Try
    End Sub

    '=====================================================================================================================================
    ' private functions
    '=====================================================================================================================================

    Private Sub FormLoadEvents() 'Form load, and actions >> On Form Loading and forms activate
        Try
            ' Setting the index raises cboLanguage_SelectedIndexChanged, which sets the initial
            ' hint and text direction.
            cboLanguage.SelectedIndex = 0
            ' Eleven matches the length IsMobileNumberValid requires.
            txtTO.MaxLength = 11

            Fill_ComPort()

            ' Stops the form from shrinking below its designed size.
            Me.MinimumSize = Me.Size
            SetUserAccess() 'Userpermission to this form 
            LoadSettings()
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetPDU(ByVal ServiceCenterNumber As String, ByVal DestNumber As String, ByVal DataCodingScheme As SMS_App.SMS.Encoder.SMS.ENUM_TP_DCS, ByVal ValidPeriod As SMS_App.SMS.Encoder.SMS.ENUM_TP_VALID_PERIOD, ByVal MsgReference As Integer, ByVal StatusReport As Boolean, ByVal UserData As String) As String()
        SMSObject = New SMS_App.SMS.Encoder.SMS()
        Dim SMSType As Integer

        ' Text over 160 characters (default alphabet) or over 70 (UCS2) switches to the
        ' concatenated encoder and sets SMSType to 1. Length is measured on txtUserData. Example:
        ' 71 UCS2 characters give a concatenated message, while 70 stay single with SMSType 0.
        Select Case DataCodingScheme
            Case SMS_App.SMS.Encoder.SMS.ENUM_TP_DCS.DefaultAlphabet
                If txtUserData.TextLength > 160 Then
                    SMSObject = New SMS_App.SMS.Encoder.ConcatenatedShortMessage()
                    SMSType = 1
                End If
            Case SMS_App.SMS.Encoder.SMS.ENUM_TP_DCS.UCS2
                If txtUserData.TextLength > 70 Then
                    SMSObject = New SMS_App.SMS.Encoder.ConcatenatedShortMessage()
                    SMSType = 1
                End If
        End Select

        ' These property sets are resolved at run time, so both encoder classes must expose the
        ' same members.
        With SMSObject
            .ServiceCenterNumber = ServiceCenterNumber
            If StatusReport Then
                .TP_Status_Report_Request = SMS_App.SMS.Encoder.SMS.ENUM_TP_SRI.Request_SMS_Report
            Else
                .TP_Status_Report_Request = SMS_App.SMS.Encoder.SMS.ENUM_TP_SRI.No_SMS_Report
            End If
            .TP_Destination_Address = DestNumber
            .TP_Data_Coding_Scheme = DataCodingScheme
            .TP_Message_Reference = 0
            .TP_Validity_Period = ValidPeriod
            .TP_User_Data = UserData
        End With

        ' A single message is wrapped in a one-element array so the caller loops the same way in
        ' both cases.
        If SMSType = 0 Then
            Dim arPdu(0) As String
            arPdu(0) = SMSObject.GetSMSPDUCode()
            Return arPdu
        Else
            Dim arPdu() As String
            arPdu = SMSObject.GetEMSPDUCode()
            Return arPdu
        End If
    End Function

    Private Function ReadUntilPrompt() As String
        Dim reply As String = ""
        ' The deadline is now plus the numeric box's value in milliseconds, with polling every
        ' millisecond. Whatever was collected is returned, whether or not ">" arrived.
        Dim deadline As Date = Now.AddMilliseconds(Convert.ToDouble(nudSleepBetweenMultipartSMS.Value))
        Do
            reply &= SerialPort1.ReadExisting()
            If reply.Contains(">") Then Exit Do
            Threading.Thread.Sleep(1)
        Loop While Now < deadline
        Return reply
    End Function

    Private Sub Fill_ComPort()
        Try
            ' Names are appended, not replaced, so this relies on being called once at load.
            For Each sPort As String In My.Computer.Ports.SerialPortNames()
                cboComPort.Items.Add(sPort.Trim)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetAndOpenComPort()
        Try
            ' Closing first lets a newly chosen port name take effect, because SerialPort refuses
            ' a PortName change while open.
            If SerialPort1.IsOpen Then SerialPort1.Close()
            If SerialPort1.IsOpen = False Then
                SerialPort1.PortName = cboComPort.Text.Trim
                SerialPort1.Open()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function MobileNumberToGSMFormat(ByVal value_ As String) As String
        Dim result As String = ""
        Try
            ' Example: "09123456789" becomes "989123456789". Input shorter than 11 characters
            ' makes Substring throw, and the result stays "".
            result = "98" & value_.Substring(1, 10)
        Catch ex As Exception

        End Try
        Return result
    End Function

    Private Function IsMobileNumberValid(ByVal value_ As String) As Boolean
        value_ = value_.Trim
        ' "09123456789" passes; "9123456789" fails on length, and "08123456789" fails on prefix.
        If value_.Length <> 11 Then Return False
        If value_.Substring(0, 2) <> "09" Then Return False
        If IsNumeric(value_) = False Then Return False

        Return True
    End Function

    Private Function Validating_() As Boolean
        txtTO.Text = txtTO.Text.Trim
        cboFrom.Text = cboFrom.Text.Trim
        cboComPort.Text = cboComPort.Text.Trim

        ' A blank message is replaced by one space so it still encodes and sends.
        If txtUserData.Text.Trim.Length = 0 Then txtUserData.Text = " "

        ' Checks run in order, and the first failure shows an error, focuses that field and
        ' returns False.
        If txtTO.Text.Trim = "" Then
            WelmeviaLibrary.Msg.Err("شماره موبایل گیرنده را وارد نمایید", "خطا")
            txtTO.Focus()
            Return False
        End If

        If Not IsMobileNumberValid(txtTO.Text) Then
            WelmeviaLibrary.Msg.Err("شماره موبایل گیرنده صحیح نمی باشد", "خطا")
            txtTO.Focus()
            Return False
        End If

        If cboFrom.Text.Trim = "" Then
            WelmeviaLibrary.Msg.Err("شماره مرکز پیام را وارد نمایید", "خطا")
            cboFrom.Focus()
            Return False
        End If

        If cboComPort.Text.Trim = "" Then
            WelmeviaLibrary.Msg.Err("پورت اتصال مودم را انتخاب نمایید", "خطا")
            cboComPort.Focus()
            Return False
        End If

        Return True
    End Function

    Private Sub LoadSettings()
        Try
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SaveSettings()
        Try
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetUserAccess()
    End Sub
End Class
