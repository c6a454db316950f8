''' <summary>
''' Reads and edits the GSM modem settings of one company: the serial port, the value in cboFrom and
''' the delay between parts of a multipart SMS. On load it fills the port list from the machine's
''' serial ports, then shows the stored values. Saving, by button or F3, trims and checks both text
''' fields and writes all three values in one SQL transaction; on success the form closes. Reading
''' and writing both first copy GN_Company_ID_ into the shared CurrentCompanyInfo_.RowID and report
''' failures through the shared Err_ object, so the caller sets GN_Company_ID_ before the form
''' loads.
''' </summary>
Public Class GN_FrmEditGSMModem_Port

#Region " My Vars "
    Public RowID_ As Long = -1
    Public CalledForm_ As Windows.Forms.Form = Nothing
    ''' <summary>
    ''' Company whose settings are read and saved; it is copied into CurrentCompanyInfo_.RowID
    ''' before each database call.
    ''' </summary>
    Public GN_Company_ID_ As Long = -1
#End Region

#Region " Methods & Function "

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnSaveAndClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAndClose.Click
        SaveData(True)
    End Sub

    Private Sub ThisForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SaveSettings()
    End Sub

    ''' <summary>
    ''' The keys go through PerformClick, so they run the same handlers as the buttons: F3 saves and
    ''' closes, Escape closes without saving, and F2 does nothing.
    ''' </summary>
    Private Sub ThisForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F3
                btnSaveAndClose.PerformClick()

            Case Windows.Forms.Keys.F2

            Case Windows.Forms.Keys.Escape
                btnExit.PerformClick()

        End Select
    End Sub

    Private Sub ThisForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        FormLoadEvents()
    End Sub

    ''' <summary>
    ''' Turns Enter into Tab so focus moves to the next control; Handled and SuppressKeyPress stop
    ''' the control itself from acting on the Enter.
    ''' </summary>
    Private Sub TextBoxes_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                e.Handled = True
                e.SuppressKeyPress = True
                SendKeys.Send("{TAB}")
        End Select

    End Sub

    ''' <summary>
    ''' Stops at the first failing step and leaves the form open, so the user can correct the input;
    ''' each step has already shown its own message.
    ''' </summary>
    Private Sub SaveData(ByVal IsCloseAfterSave_ As Boolean)
        If Not Validating_() Then Exit Sub
        If Not UPDATE_() Then Exit Sub

        If IsCloseAfterSave_ Then
            Me.Close()
        Else
            CLEAR_DATA_()
        End If
    End Sub

    ''' <summary>
    ''' The trimmed text is written back into the controls, so the saved values carry no surrounding
    ''' spaces. cboFrom is checked first, so only the first empty field is reported and focused.
    ''' </summary>
    Private Function Validating_() As Boolean
        cboFrom.Text = cboFrom.Text.Trim
        cboComPort.Text = cboComPort.Text.Trim
        If cboFrom.Text.Trim = "" Then
            WelmeviaLibrary.Msg.Err("شماره مرکز پیام را وارد نمایید", "خطا")
            cboFrom.Focus()
            Return False
        ElseIf cboComPort.Text.Trim = "" Then
            WelmeviaLibrary.Msg.Err("پورت اتصال مودم را انتخاب نمایید", "خطا")
            cboComPort.Focus()
            Return False
        End If
        Return True
    End Function

    Private Function UPDATE_() As Boolean
        Dim Result_ As Boolean = False

        ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID = Me.GN_Company_ID_

        ERP_Common.PublicVariables.Err_.ClearErr()

        Dim Tran_ As SqlClient.SqlTransaction
        Dim Conn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)

        Try
            Conn_.Open()
            Tran_ = Conn_.BeginTransaction()

            Dim oGN_AppSetting As New ERP_DatabaseLayer.General.GN_AppSetting(Tran_, Conn_)
            ' Convert.ToInt32 rounds the decimal Value to the nearest even integer at .5, so 2.5
            ' is saved as 2 and 3.5 as 4.
            If Not oGN_AppSetting.Update_GSMModem_Port(cboComPort.Text, cboFrom.Text, System.Convert.ToInt32(nudSleepBetweenMultipartSMS.Value)) Then GoTo A01

            ' Commit runs only when the update returned True; otherwise the transaction stays
            ' uncommitted when the connection is closed below, and SqlClient then discards its
            ' work.
            Tran_.Commit()
            Result_ = True

        Catch ex As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
        End Try

A01:
        ' Reached after success, after a False update, and after an exception recorded in Err_ by
        ' the Catch. Result_ alone records whether Commit ran.
        If Conn_.State = ConnectionState.Open Then Conn_.Close()

        If Not Result_ Then ERP_Common.PublicVariables.Err_.MsgErr()

        Return Result_
    End Function

    ''' <summary>
    ''' Reads through a GN_AppSetting built without a transaction. A failure partway leaves the
    ''' controls that were filled earlier holding their new values.
    ''' </summary>
    Private Sub SHOW_INFO_()
        Dim Result_ As Boolean = False
        ERP_Common.PublicVariables.Err_.ClearErr()

        ' The settings shown are those of the company the caller names, as UPDATE_ saves them.
        ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID = Me.GN_Company_ID_

        Try
            Dim GN_AppSetting As New ERP_DatabaseLayer.General.GN_AppSetting()
            cboComPort.Text = GN_AppSetting.Get_GSMModem_Port()
            cboFrom.Text = GN_AppSetting.Get_GSMModem_MarkazPayamNumber()
            ' A NumericUpDown throws when given a value outside its Minimum..Maximum range, so a
            ' stored delay outside that range ends up in the Catch.
            nudSleepBetweenMultipartSMS.Value = GN_AppSetting.Get_GSMModem_LongSMSWaitMiliSeconds()

            Result_ = True

        Catch ex As Exception
            ' A getter that failed has already recorded its cause (and returned -1, which throws here).
            If Not ERP_Common.PublicVariables.Err_.IsErr Then ERP_Common.PublicVariables.Err_.ErrDesc = ex.Message
        End Try

        If Not Result_ Then ERP_Common.PublicVariables.Err_.MsgErr()

    End Sub

    ''' <summary>
    ''' The ports are listed before SHOW_INFO_ sets the stored port text. MinimumSize takes the size
    ''' at load, so the user can enlarge the form but not shrink it below that size.
    ''' </summary>
    Private Sub FormLoadEvents()
        Fill_ComPort()
        SHOW_INFO_()
        Me.MinimumSize = Me.Size
        SetUserAccess()
        LoadSettings()
    End Sub

    Private Sub CLEAR_DATA_()
    End Sub

    ''' <summary>
    ''' Any exception is swallowed, leaving the list partly filled or empty; Validating_ still
    ''' refuses an empty port text.
    ''' </summary>
    Private Sub Fill_ComPort()
        Try
            For Each sp In My.Computer.Ports.SerialPortNames
                cboComPort.Items.Add(sp.Trim)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadSettings()
    End Sub

    Private Sub SaveSettings()
    End Sub

    Private Sub SetUserAccess()
    End Sub

#End Region

End Class
