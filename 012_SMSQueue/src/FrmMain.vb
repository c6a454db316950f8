' Runs an SMS sending queue on a Windows form. It periodically adds birthday greetings to the
' queue and sends each pending queue row either through a GSM modem on a serial port or through an
' SMS web service, then marks the row as sent. The grid bound to the queue table is the work list:
' Fill_Grid reloads it, SendSMS_FromQueue walks its rows, and Update_IsSended_TRUE writes each
' result back in its own transaction. Start_Service and Stop_Service share one flag,
' btnStart.Enabled, which keeps the processing loop alive until a stop request re-enables the
' button. The company combo is copied into CurrentCompanyInfo_.RowID before each database pass.
Imports ERP_Common.Enums
Imports ERP_Common.Common
Imports ERP_Common.Security
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.AmirSetting
Imports WelmeviaLibrary.WelmeviaValidation

Public Class FrmMain
#Region "Properties"
    ''' <summary>
    ''' RowID of the grid row that was current before the last reload, or -1 if there was none;
    ''' Fill_Grid uses it to reselect that row.
    ''' </summary>
    Dim current_RowID As Long = -1
    ''' <summary>
    ''' Queue table currently bound to GridEX1; each Fill_Grid call replaces it.
    ''' </summary>
    Dim dt_ As New DataTable
    Dim IsShowMaximized_ As Boolean = False
    ''' <summary>
    ''' Extra filter text passed unchanged to the queue query in Fill_Grid.
    ''' </summary>
    Dim WhereCondition_ As String = ""
    Dim IsSerialReadComplete As Boolean = False
    ''' <summary>
    ''' Declared without a type, so it is late-bound Object; GetPDU stores either a single-part or a
    ''' concatenated encoder here and calls the same members on both.
    ''' </summary>
    Dim SMSObject

    Property IsShowMaximized() As Boolean
        Get
            Return IsShowMaximized_
        End Get
        Set(ByVal value As Boolean)
            IsShowMaximized_ = value
        End Set
    End Property

    Property WhereCondition() As String
        Get
            Return WhereCondition_
        End Get
        Set(ByVal value As String)
            WhereCondition_ = value
        End Set
    End Property


#End Region


#Region "Form Events"

    Private Sub ThisForm_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        SaveSettings()
    End Sub

    ' Form Load 
    Private Sub ThisForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        FormLoadEvents()
    End Sub

    Private Sub ThisForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    End Sub

    Private Sub GridEX1_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridEX1.CurrentCellChanged

    End Sub

    ''' <summary>
    ''' Home and End jump to the first or last grid row, but only when the grid has rows, since a
    ''' move on an empty grid has no target.
    ''' </summary>
    Private Sub GridEX1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles GridEX1.KeyDown

        Select Case e.KeyCode
            Case Keys.Home
                If GridEX1.RowCount > 0 Then
                    GridEX1.MoveFirst()
                End If
            Case Keys.End
                If GridEX1.RowCount > 0 Then
                    GridEX1.MoveLast()
                End If
        End Select

    End Sub

    Private Sub GridEX1_RowDoubleClick(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.RowActionEventArgs) Handles GridEX1.RowDoubleClick
    End Sub

    Private Sub GridEX1_ColumnButtonClick(ByVal sender As System.Object, ByVal e As Janus.Windows.GridEX.ColumnActionEventArgs) Handles GridEX1.ColumnButtonClick
    End Sub

    Private Sub btnFillGrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFillGrid.Click
        Call Fill_Grid()
    End Sub

    Private Sub btnSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSettings.Click
        ' Opens the modem port settings dialog for the company chosen in the combo.
        Dim frm As New GN_FrmEditGSMModem_Port
        frm.GN_Company_ID_ = cboGN_Company.SelectedValue
        frm.ShowDialog()
    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        Call Start_Service()
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Call Stop_Service()
    End Sub

    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click

        ' Adds every row index to the selection. The button is disabled during the loop and
        ' re-enabled in Finally, so it comes back even if an Add throws; any exception is ignored.
        Try
            btnSelectAll.Enabled = False
            For i As Integer = 0 To GridEX1.RowCount - 1
                GridEX1.SelectedItems.Add(i)
            Next
        Catch ex As Exception
        Finally
            btnSelectAll.Enabled = True
        End Try

    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Call DeleteRecord()
    End Sub


#End Region


#Region "Form functions definition"
      
    Private Sub FormLoadEvents()
        ' Order matters: companies must be loaded before Fill_Grid, because Fill_Grid reads the
        ' combo's selected company.
        If IsShowMaximized_ Then
            Me.WindowState = FormWindowState.Maximized
        End If

        ' Fill combos
        Call Fill_Combo()
        Call Fill_Grid()

        Dim L As New ERP_DatabaseLayer.General.GN_AppSetting
        ' The stored mechanism index maps straight to the combo: 0 means modem and 1 means web
        ' service, as used by SendSMS_FromQueue.
        cboSendSMS_Mechanism.SelectedIndex = L.Get_SendSMS_Mechanism()

        ' The timer's first tick starts the service automatically, once, after the form has
        ' finished loading.
        TimerStartService.Start()

        SetUserAccess()
        LoadSettings()

    End Sub

    Public Sub Fill_Grid()
        ' Records the current row before the DataSource is replaced, because rebinding loses the
        ' grid position.
        Call Set_current_RowID()

        CurrentCompanyInfo_.RowID = cboGN_Company.SelectedValue

        Dim L As New ERP_DatabaseLayer.General.GN_SMSQueue
        dt_ = L.Select_All(IsActive.All, False, WhereCondition_)
        GridEX1.DataSource = dt_
        Call SetFastReportDataTable()

        ' Reselects the saved row by RowID. When current_RowID is -1 or the row is gone, nothing
        ' matches and the grid keeps its default position.
        GridEX1.Find( _
                        GridEX1.CurrentTable.Columns("RowID"), _
                        Janus.Windows.GridEX.ConditionOperator.Equal, _
                        current_RowID, -1, 1)
    End Sub

    Private Sub Set_current_RowID()
        '' On Normal State
        current_RowID = -1
        ' Reads the RowID of the current row only when one exists and has a non-negative index;
        ' otherwise current_RowID stays -1.
        If GridEX1.RowCount >= 0 Then
            If IsNothing(GridEX1.CurrentRow) = False Then
                With GridEX1.CurrentRow
                    If .RowIndex >= 0 Then
                        current_RowID = GetNumericValue(GridEX1.CurrentRow.Cells("RowID").Value, -1)
                    End If
                End With
            End If
        End If
    End Sub

    Private Sub SetFastReportDataTable()
    End Sub

    Private Sub Fill_Combo()
        Dim dt As New DataTable

        Dim L As New ERP_DatabaseLayer.General.GN_Company
        dt = L.Select_All(IsActive.OnlyActives, "")

        With cboGN_Company
            .ValueMember = "RowID"
            .DisplayMember = "RowName"
            .DataSource = dt
        End With
    End Sub

    Private Sub DeleteRecord()
        ' Stops at once if the user lacks access right 33012.
        If ERP_DatabaseLayer.General.Functions.IsAccess(33012, True) = False Then
            Exit Sub
        End If


        ' Check can update 
        For Each Item As Janus.Windows.GridEX.GridEXSelectedItem In GridEX1.SelectedItems
            Dim RowID As Long = GetNumericValue(Item.GetRow.Cells("RowID").Value, -1)
            Dim L As New ERP_DatabaseLayer.General.GN_SMSQueue
            If L.CanDelete(RowID, True) = False Then
                GridEX1.MoveTo(Item.GetRow)
                Exit Sub
            End If
        Next


        Dim selCount As Integer = GridEX1.SelectedItems.Count
        If selCount = 0 Then
            Exit Sub
        End If

        If Msg.Delete("آیا از حذف رکوردهای انتخاب شده مطمئن هستید", "تائید حذف") = MsgBoxResult.No Then
            Exit Sub
        End If

        ' TransactionComplete is set only after Commit. The code after label 1000 uses it to
        ' decide between reloading the grid and showing the stored error.
        Dim TransactionComplete As Boolean = False
        Err_.ClearErr()
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim tr As SqlClient.SqlTransaction
        Dim OkCount As Integer = 0

        With ProgressBarItem1
            .Visible = True
            .Maximum = selCount
            .Minimum = 0
            .Value = 0
        End With

        Try
            Cn.Open()
            tr = Cn.BeginTransaction

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' User code started
            Dim L1 As New ERP_DatabaseLayer.General.GN_SMSQueue(tr, Cn)
            For Each Item As Janus.Windows.GridEX.GridEXSelectedItem In GridEX1.SelectedItems
                Dim RowID As Long = GetNumericValue(Item.GetRow.Cells("RowID").Value, -1)
                ' Any failed delete jumps past Commit. Closing the connection with the transaction
                ' still open discards it, so either all selected rows are deleted or none are.
                If L1.Delete_(GetNumericValue(RowID, -1)) = False Then
                    GridEX1.MoveTo(Item.GetRow)
                    GoTo 1000 ' Exit even if one delete proccess failed
                End If
                OkCount = OkCount + 1
                ProgressBarItem1.Value += 1
                Bar1.Refresh()
                ' DoEvents lets the progress bar repaint during a long delete, because this loop
                ' runs on the UI thread.
                My.Application.DoEvents()
            Next

            ' User code finished
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            tr.Commit()
            TransactionComplete = True

        Catch exp As Exception
            Err_.ErrDesc = exp.Message
        End Try
1000:
        If Cn.State = ConnectionState.Open Then
            Cn.Close()
        End If

        If TransactionComplete Then
            ' Reloads the grid only when rows were actually removed. Example: with 5 selected rows
            ' all deleted, OkCount is 5 and the grid is refreshed.
            If (OkCount > 0) Then
                Call Fill_Grid()
                Msg.Info("تعداد " & OkCount.ToString & " رکورد حذف گردید ", "توجه")
            End If
        Else
            Err_.MsgErr()
        End If

        ProgressBarItem1.Visible = False
    End Sub

    ''' <summary>
    ''' Queues one birthday SMS per customer returned for today's date and records each customer's
    ''' send year. All inserts and year updates share one transaction, and a single failure drops
    ''' the whole batch. The feature is switched off unless the app setting enables it.
    ''' </summary>
    Private Sub Process_BN_BirthDateSMS_Text()
        Dim L_AppSetting As New ERP_DatabaseLayer.General.GN_AppSetting
        If L_AppSetting.Get_BN_IsSMSForBirthDate() = False Then
            Exit Sub
        End If


        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim tr As SqlClient.SqlTransaction

        Try
            Cn.Open()
            tr = Cn.BeginTransaction
            Dim L_Customer As New ERP_DatabaseLayer.Banking.BN_Customer(tr, Cn)
            Dim L_AppSettingTr As New ERP_DatabaseLayer.General.GN_AppSetting(tr, Cn)
            Dim L_SMSQueue As New ERP_DatabaseLayer.General.GN_SMSQueue(tr, Cn)
            Dim L_Person As New ERP_DatabaseLayer.General.GN_Person(tr, Cn)
            Dim Current_Farsi_Date As String = FarsiDate.strFarsiDate
            Dim dt As DataTable = L_Customer.Select_For_DateOfBirth_SMS(ERP_Common.Enums.IsActive.OnlyActives, Current_Farsi_Date, "")
            Dim Count_ As Integer = 0
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim GN_Person_ID As Long = GetNumericValue(dt.Rows(i)("GN_Person_ID"), -1)
                Dim CustomerName As String = GetStringValue(dt.Rows(i)("RowName"), "")
                Dim MobileForSMS As String = GetStringValue(dt.Rows(i)("MobileForSMS"), "")

                ' Get Text content
                Dim CustomerSMSContent As String = L_AppSettingTr.Get_BN_BirthDateSMS_Text()
                CustomerSMSContent = WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(CustomerSMSContent)
                CustomerSMSContent = GetStringValue(Replace(CustomerSMSContent, "**نام_مشتری**", CustomerName), "")

                Dim UniqueIdentifier As String = ERP_DatabaseLayer.General.Functions.Get_UniqueIdentifier().ToString
                ' Inserting a row to queue
                If IsMobileNumberValid(MobileForSMS) And CustomerSMSContent.Trim.Length > 0 Then
                    ' 101 is the queue type passed for birthday messages; a fresh unique
                    ' identifier is created for each row.
                    If L_SMSQueue.Insert_(101, GN_Person_ID, MobileForSMS, "", "", CustomerSMSContent, Current_Farsi_Date, "", "", UniqueIdentifier) = False Then
                        GoTo 1000
                    End If
                End If


                ' Stores the first four characters of the current date string as the last send
                ' year for this person.
                If L_Person.Update_DateOfBirth_LastSendSMSYear(GN_Person_ID, Current_Farsi_Date.Substring(0, 4)) = False Then
                    GoTo 1000
                End If

                Count_ += 1
            Next

            ' Commits only when at least one customer was processed. Otherwise, or after a jump to
            ' 1000, the connection is closed without commit, which drops the transaction.
            ' Exceptions are swallowed silently here.
            If Count_ > 0 Then
                tr.Commit()
            End If

        Catch ex As Exception
        End Try
1000:
        If Cn.State = ConnectionState.Open Then
            Cn.Close()
        End If

    End Sub

    ''' <summary>
    ''' The timer is stopped before starting the service so that this tick handler, which blocks
    ''' inside Start_Service, fires only once.
    ''' </summary>
    Private Sub TimerStartService_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerStartService.Tick
        TimerStartService.Stop()
        TimerStartService.Enabled = False

        Call Start_Service()
    End Sub

    Private Sub Start_Service()
        Try
            TimerStartService.Stop()
            TimerStartService.Enabled = False
            ' Disabling btnStart is the running flag. The While below repeats until Stop_Service
            ' enables it again.
            btnStart.Enabled = False
            btnStop.Enabled = True
            btnFillGrid.Enabled = False

            ' Each pass first queues birthday messages, then sends the queue, then reloads the
            ' grid so that the next pass sees new rows and sent rows. DoEvents lets a Stop click
            ' be processed between passes.
            While btnStart.Enabled = False
                My.Application.DoEvents()
                Call Process_BN_BirthDateSMS_Text()
                Call SendSMS_FromQueue()
                Call Fill_Grid()
            End While
        Catch ex As Exception
            Err_.ErrDesc = ex.Message
        End Try
    End Sub

    Private Sub Stop_Service()
        Try
            ' Enabling btnStart ends the Start_Service loop and the per-row loop in
            ' SendSMS_FromQueue at their next check; it does not interrupt a send already in
            ' progress.
            btnStart.Enabled = True
            btnStop.Enabled = False
            btnFillGrid.Enabled = True
        Catch ex As Exception
            Err_.ErrDesc = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Sends the rows currently shown in the grid, one at a time, using the mechanism chosen in
    ''' cboSendSMS_Mechanism. A modem failure stops the engine after the loop ends, and a web
    ''' service failure stops it at once. A row is marked sent in the database and in the grid only
    ''' after a reported success.
    ''' </summary>
    Friend Sub SendSMS_FromQueue()
        Dim SendCount As Integer = 0
        Dim Stop_ServiceRequested As Boolean = False

        Try
            CurrentCompanyInfo_.RowID = cboGN_Company.SelectedValue

            Dim L_AppSetting As New ERP_DatabaseLayer.General.GN_AppSetting
            Dim ComPort As String = L_AppSetting.Get_GSMModem_Port()
            Dim MarkazPayamNumber As String = L_AppSetting.Get_GSMModem_MarkazPayamNumber()
            Dim SleepBetweenMultipartSMS As Integer = L_AppSetting.Get_GSMModem_LongSMSWaitMiliSeconds
            ' -1 means not set; Thread.Sleep(-1) would wait forever, so the settings form's default is used.
            If SleepBetweenMultipartSMS < 0 Then SleepBetweenMultipartSMS = 2000
            Dim USERNAME_SMS As String = L_AppSetting.Get_SMSWebServiceUserName()
            Dim USERPASSWORD_SMS As String = L_AppSetting.Get_SMSWebServicePassword()
            Dim MOBILENUMBER_SMS As String = L_AppSetting.Get_SMSWebServiceDedicatedNumber()

            With ProgressBarItem1
                .Visible = True
                ' The progress bar maximum is the grid row count, and it is advanced once per
                ' processed row.
                .Maximum = GridEX1.RowCount
                .Value = 0
            End With

            ' Initialize extensible Component
            Dim L_LoanSMSConfig As New ERP_DatabaseLayer.Banking.BN_LoanSMSConfig
            Dim L_LoanSMS As New ERP_DatabaseLayer.Banking.BN_LoanSMS


            For i As Integer = 0 To GridEX1.RowCount - 1
                ' Checked before each row, so pressing Stop ends the pass between messages.
                If btnStart.Enabled Then
                    Exit For
                End If
                My.Application.DoEvents()

                Dim RowID As Long = GetNumericValue(GridEX1.GetRow(i).Cells("RowID").Value, -1)
                Dim SMS_Text As String = GetStringValue(GridEX1.GetRow(i).Cells("SMS_Text").Value, "").Trim
                Dim MobileNumberTo As String = GetStringValue(GridEX1.GetRow(i).Cells("MobileNumberTo").Value, "").Trim

                ' Only rows with text and a valid 11-character number are sent. All other rows go to
                ' the Else branch and are marked sent without sending, so they leave the queue.
                If SMS_Text.Trim.Length > 0 And MobileNumberTo.Length = 11 And IsMobileNumberValid(MobileNumberTo) Then

                    SMS_Text = GetFarsi(SMS_Text)

                    Try
                        ' Any other combo index sends nothing and leaves the row unmarked.
                        Select Case cboSendSMS_Mechanism.SelectedIndex
                            Case 0 ' From Modem 
                                ' A false result from the modem path sets a flag and ends the
                                ' loop. The stop and the error messages are then shown once after
                                ' the loop.
                                If Send_One_SMS(MobileNumberTo, MarkazPayamNumber, ComPort, SMS_Text, SleepBetweenMultipartSMS) Then
                                    Call Update_IsSended_TRUE(RowID)
                                    SendCount += 1
                                    GridEX1.GetRow(i).BeginEdit()
                                    ' Updates the grid cell as well, so the display matches the
                                    ' database without a reload.
                                    GridEX1.GetRow(i).Cells("IsSended").Value = True
                                    GridEX1.GetRow(i).EndEdit()
                                Else
                                    Stop_ServiceRequested = True
                                    Exit For ' Exit loop
                                End If

                            Case 1 ' With webservice
                                If Send_One_SMS_By_WebService(MobileNumberTo, SMS_Text, USERNAME_SMS, USERPASSWORD_SMS, MOBILENUMBER_SMS, RowID) Then
                                    Call Update_IsSended_TRUE(RowID)
                                    SendCount += 1
                                    GridEX1.GetRow(i).BeginEdit()
                                    GridEX1.GetRow(i).Cells("IsSended").Value = True
                                    GridEX1.GetRow(i).EndEdit()
                                Else
                                    ' A web service failure stops the engine, shows the stored
                                    ' error and returns without hiding the progress bar.
                                    Call Stop_Service()
                                    Msg.Err(Err_.ErrDesc, "خطا")
                                    Msg.Info("موتور ارسال پیامک متوقف شد، بعد از رفع اشکال مجددا موتور را اجرا نمایید", "توجه")
                                    Exit Sub
                                End If
                        End Select
                    Catch exp As Exception
                        ' Exceptions from a single row are recorded and the loop moves on; that
                        ' row stays unmarked and is retried on the next pass.
                        Err_.ErrDesc = exp.Message()
                    End Try
                   
                Else
                    ' Rows that fail the check are marked sent without sending, so they leave the
                    ' queue.
                    Call Update_IsSended_TRUE(RowID)
                End If

                ProgressBarItem1.Value += 1
                Bar1.Refresh()
                My.Application.DoEvents()
            Next
        Catch ex As Exception
            Err_.ErrDesc = ex.Message
        End Try

        If Stop_ServiceRequested Then
            Call Stop_Service()
            Err_.MsgErr()
            Msg.Info("موتور ارسال پیامک متوقف شد، بعد از رفع اشکال مجددا موتور را اجرا نمایید", "توجه")
        End If

        ProgressBarItem1.Visible = False

    End Sub

    ''' <summary>
    ''' Sends one text through the modem as one or more PDU parts using GSM AT commands. The result
    ''' means only that all writes completed without an exception; modem replies are read and
    ''' discarded, not checked. The failure reason is left in Err_.ErrDesc.
    ''' </summary>
    Private Function Send_One_SMS(ByVal TO_ As String, ByVal From_ As String, ByVal ComPort_ As String, ByVal UserData_ As String,
                              ByVal SleepBetweenMultipartSMS_ As Integer) As Boolean

        Dim Success As Boolean = False
        Try

            TO_ = TO_.Trim
            From_ = From_.Trim
            ComPort_ = ComPort_.Trim

            ' Empty text is replaced by a single space, so the encoder always receives some user
            ' data.
            If UserData_.Trim.Length = 0 Then
                UserData_ = " "
            End If

            If TO_.Trim = "" Then
                Err_.ErrDesc = "شماره موبایل گیرنده را وارد نمایید"
                Return False
            End If
            If Not IsMobileNumberValid(TO_) Then
                Err_.ErrDesc = "شماره موبایل گیرنده صحیح نمی باشد"
                Return False
            End If
            If From_.Trim = "" Then
                Err_.ErrDesc = "شماره مرکز پیام را وارد نمایید"
                Return False
            End If
            If ComPort_.Trim = "" Then
                Err_.ErrDesc = "پورت اتصال مودم را انتخاب نمایید"
                Return False
            End If

            ' The port is closed and reopened on each send. If opening fails, the error is only
            ' stored, and the first Write below throws into the Catch.
            Call SetAndOpenComPort(ComPort_)
            Dim SMSObject = New SMS.Encoder.SMS
            Dim PDC As String = ""
            Dim PDC_Length As String = ""
            ' The number is converted to international form and encoded as UCS2 with maximum
            ' validity and a status report request; long texts come back as several parts.
            Dim PDUCodes As String() = GetPDU(From_.Trim, MobileNumberToGSMFormat(TO_.Trim), SMS.Encoder.SMS.ENUM_TP_DCS.UCS2, SMS.Encoder.SMS.ENUM_TP_VALID_PERIOD.Maximum, 0, True, UserData_)
            If PDUCodes.Length > 0 Then
                For i As Integer = LBound(PDUCodes) To UBound(PDUCodes)
                    PDC = PDUCodes(i)
                    If PDC.Trim.Length > 0 Then
                        ' AT+CMGS in PDU mode needs the octet count without the service-centre
                        ' prefix. The first octet gives that prefix length. Example: 60 hex
                        ' characters starting with "07" give (60 - 14 - 2) / 2 = 22.
                        PDC_Length = CStr(((PDUCodes(i).Length) - ((Val("&H" & Mid(PDUCodes(i), 1, 2)) * 2)) - 2) / 2)
                        PDC_Length = PDC_Length.Trim
                    End If

                    TimerReadPort.Enabled = False
                    ' Each part is sent with this sequence: PDU mode, message storage, UCS2
                    ' character set, then CMGS with the length. The PDU follows, ended by Ctrl-Z.
                    ' Each step waits the configured delay and clears the input buffer.
                    SerialPort1.Write("AT+CMGF=0" & Chr(13) & Chr(10))
                    System.Threading.Thread.Sleep(SleepBetweenMultipartSMS_)
                    SerialPort1.ReadExisting()

                    SerialPort1.Write("AT+CPMS=""MT""" & Chr(13) & Chr(10))
                    System.Threading.Thread.Sleep(SleepBetweenMultipartSMS_)
                    SerialPort1.ReadExisting()

                    SerialPort1.Write("AT+CSCS=""UCS2""" & Chr(13) & Chr(10))
                    System.Threading.Thread.Sleep(SleepBetweenMultipartSMS_)
                    SerialPort1.ReadExisting()

                    SerialPort1.Write("AT+CMGS=" & PDC_Length & Chr(13))
                    System.Threading.Thread.Sleep(SleepBetweenMultipartSMS_)
                    SerialPort1.ReadExisting()

                    SerialPort1.Write(PDC & Chr(26))
                    System.Threading.Thread.Sleep(SleepBetweenMultipartSMS_)
                    SerialPort1.ReadExisting()
                Next
            End If


            ' Can send message if reach here
            Success = True

            ' Waits four times the delay after the last part before returning.
            System.Threading.Thread.Sleep(SleepBetweenMultipartSMS_ * 4)
        Catch exp As Exception
            Err_.ErrDesc = exp.Message()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Marks one queue row as sent in its own short transaction and reports failure to the user
    ''' straight away. Callers ignore the return value.
    ''' </summary>
    Private Function Update_IsSended_TRUE(ByVal RowID_ As Long) As Boolean
        Dim Success As Boolean = False
        CurrentCompanyInfo_.RowID = cboGN_Company.SelectedValue

        Err_.ClearErr()
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim tr As SqlClient.SqlTransaction

        Try
            Cn.Open()
            tr = Cn.BeginTransaction

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Code in indentation started
            Dim L As New ERP_DatabaseLayer.General.GN_SMSQueue(tr, Cn)
            If L.Update_IsSended(RowID_, True) = False Then
                ' Jumps past Commit; closing the connection then discards the transaction.
                GoTo 1000
            End If
            ' Code in indentation finished
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            tr.Commit()
            Success = True
        Catch exp As Exception
            Err_.ErrDesc = exp.Message
        End Try
1000:
        If Cn.State = ConnectionState.Open Then
            Cn.Close()
        End If
        If Success = False Then
            Err_.MsgErr()
        End If

        Return Success
    End Function

    Private Sub SetAndOpenComPort(ByVal ComPort_ As String)
        Try
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If


            If SerialPort1.IsOpen = False Then
                SerialPort1.PortName = ComPort_.Trim
                SerialPort1.Open()
            End If

        Catch ex As Exception
            Err_.ErrDesc = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Picks a concatenated encoder when the text is longer than one message allows: 160 characters
    ''' for the default alphabet, 70 for UCS2. Example: an 80-character UCS2 text uses the
    ''' concatenated encoder and returns one PDU per part. Otherwise it returns an array with a
    ''' single PDU.
    ''' </summary>
    Private Function GetPDU(ByVal ServiceCenterNumber As String, ByVal DestNumber As String, ByVal DataCodingScheme As SMS.Encoder.SMS.ENUM_TP_DCS, ByVal ValidPeriod As SMS.Encoder.SMS.ENUM_TP_VALID_PERIOD, ByVal MsgReference As Integer, ByVal StatusReport As Boolean, ByVal UserData As String) As String()
        SMSObject = New SMS.Encoder.SMS
        Dim SMSObjectType As Integer

        'Selection of concatenated or not.
        Select Case DataCodingScheme
            Case SMS.Encoder.SMS.ENUM_TP_DCS.DefaultAlphabet
                If UserData.Length > 160 Then
                    SMSObject = New SMS.Encoder.ConcatenatedShortMessage
                    SMSObjectType = 1
                End If
            Case SMS.Encoder.SMS.ENUM_TP_DCS.UCS2
                If UserData.Length > 70 Then
                    SMSObject = New SMS.Encoder.ConcatenatedShortMessage
                    SMSObjectType = 1
                End If
        End Select
        'Variables Assignment.
        With SMSObject
            .ServiceCenterNumber = ServiceCenterNumber
            If StatusReport Then
                .TP_Status_Report_Request = SMS.Encoder.SMS.ENUM_TP_SRI.Request_SMS_Report
            Else
                .TP_Status_Report_Request = SMS.Encoder.SMS.ENUM_TP_SRI.No_SMS_Report
            End If
            .TP_Destination_Address = DestNumber
            .TP_Data_Coding_Scheme = DataCodingScheme
            ' The message reference is always set to 0; the MsgReference argument is not used.
            .TP_Message_Reference = 0
            .TP_Validity_Period = ValidPeriod
            .TP_User_Data = UserData
        End With
        'Encode and display result.
        If SMSObjectType = 0 Then
            Dim PDUCode(0) As String
            PDUCode(0) = SMSObject.GetSMSPDUCode
            Return (PDUCode)
        Else
            Return (SMSObject.GetEMSPDUCode())
        End If
    End Function

    ''' <summary>
    ''' Drops the leading character and adds "98" before the next ten. Example: "09000000000"
    ''' becomes "989000000000". Shorter input throws; the error is stored and an empty string is
    ''' returned.
    ''' </summary>
    Private Function MobileNumberToGSMFormat(ByVal value_ As String) As String
        Dim GSMNumber As String = ""
        Try
            GSMNumber = "98" & value_.Substring(1, 10)
        Catch ex As Exception
            Err_.ErrDesc = ex.Message
        End Try

        Return GSMNumber
    End Function

    ''' <summary>
    ''' Validates the number and then calls the web service only when the mechanism index is 1.
    ''' Success means no exception was raised, and the returned message Id is not used.
    ''' </summary>
    Private Function Send_One_SMS_By_WebService(ByVal TO_ As String, ByVal Message_ As String, ByVal USERNAME_SMS As String, ByVal USERPASSWORD_SMS As String, _
                                                ByVal MOBILENUMBER_SMS As String, ByVal MessageId_ As Long) As Boolean

        Dim Success As Boolean = False
        Dim MessageId As String = ""

        Try

            TO_ = TO_.Trim

            If TO_.Trim = "" Then
                Err_.ErrDesc = "شماره موبایل گیرنده را وارد نمایید"
                Return False
            End If
            If Not IsMobileNumberValid(TO_) Then
                Err_.ErrDesc = "شماره موبایل گیرنده صحیح نمی باشد"
                Return False
            End If

            Select Case cboSendSMS_Mechanism.SelectedIndex
                Case 0

                Case 1
                    MessageId = SendMessages_By_NikSMS_WebService( _
                                                TO_, _
                                                Message_,
                                                USERNAME_SMS,
                                                USERPASSWORD_SMS,
                                                MOBILENUMBER_SMS,
                                                MessageId_)


            End Select
            ' Can send message if reach here
            Success = True
        Catch exp As Exception
            Err_.ErrDesc = exp.Message()
        End Try

        Return Success
    End Function


    ''' <summary>
    ''' Sends one message to a single number through the web service client, timed for now. The
    ''' queue RowID is passed as the caller's message id, and the Id of the service response is
    ''' returned.
    ''' </summary>
    Private Function SendMessages_By_NikSMS_WebService(ByVal MobileNumber_ As String, ByVal Message_ As String, ByVal USERNAME_SMS As String, ByVal USERPASSWORD_SMS As String, _
                                                   ByVal MOBILENUMBER_SMS As String, ByVal MessageId_ As Long) As String
        Dim ws As New NiksmsWebservice.NiksmsWebserviceClient
        Dim Auth As New NiksmsWebservice.AuthenticationModel


        Auth.Username = USERNAME_SMS
        Auth.Password = USERPASSWORD_SMS


        Dim sms As New NiksmsWebservice.GroupSmsModel


        sms.Message = Message_
        sms.SenderNumber = MOBILENUMBER_SMS


        Dim numbers As New NiksmsWebservice.ArrayOfString
        numbers.Add(MobileNumber_)

        sms.Numbers = numbers
        sms.SendType = NiksmsWebservice.OperatorSmsSendType.Normal
        sms.SendOn = Date.Now

        Dim y As New NiksmsWebservice.ArrayOfLong
        y.Add(MessageId_)

        sms.YourMessageId = y


        Return ws.GroupSms(Auth, sms).Id
    End Function

    Private Sub LoadSettings()

    End Sub

    Private Sub SaveSettings()

    End Sub

    Private Sub SetUserAccess()

    End Sub



    ''' <summary>
    ''' Looks up the user by login name and password and loads that user's row into
    ''' CurrentUserInfo_. If no row matches, CurrentUserInfo_ is left unchanged, and errors are
    ''' shown in a message box.
    ''' </summary>
    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        Try

            Dim L_UserInfo As New ERP_DatabaseLayer.Security.SC_UserInfo
            Dim RowID As Long = L_UserInfo.Get_RowID(txtUserLoginName.Text, txtUserLoginPassword.Text)
            Dim dt As DataTable = L_UserInfo.Select_By_RowID(RowID)
            If dt.Rows.Count > 0 Then
                With CurrentUserInfo_
                    .RowID = GetNumericValue(dt.Rows(0)("RowID"), -1)
                    .RowName = GetStringValue(dt.Rows(0)("RowName"), "")
                    .RowDesc = GetStringValue(dt.Rows(0)("RowDesc"), "")
                    .UserLoginName = GetStringValue(dt.Rows(0)("UserLoginName"), "")
                    .IsAdmin = GetBooleanValue(dt.Rows(0)("IsAdmin"), False)
                    .IsActive = GetBooleanValue(dt.Rows(0)("IsActive"), False)
                End With
            End If
            dt = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region


End Class
