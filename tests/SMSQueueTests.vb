Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' 012 SMSQueue: one pass of FrmMain's sending engine through the SMS web-service stand-in (stubs/SmsWebService at
' the address of the tests' App.config, logging to $SMSWEBSERVICE_LOG), against the SQL Server stand-in.
' A queued 11-character number that is not a mobile number is marked sent without sending, and does not stop the engine.
Public Class SMSQueueTests

    <Fact>
    Public Sub OnePassSendsTheQueueThroughTheWebServiceAndMarksRowsSent()
        Dim Cn As String = TestDatabase.Create("SMSQueue")
        Dim Db As String = New SqlConnectionStringBuilder(Cn).InitialCatalog
        TestDatabase.Scalar(Cn, "UPDATE GN_AppSetting SET SendSMS_Mechanism = 1, SMSWebServiceUserName = N'demo', SMSWebServicePassword = N'demo', SMSWebServiceDedicatedNumber = N'30001234'")
        TestDatabase.Scalar(Cn, "INSERT INTO GN_SMSQueue (GN_Company_ID, GN_Fix_SMSQueueType_ID, MobileNumberTo, SMS_Text, IsSended, IsDelivered) VALUES " &
               "(1, 101, N'09121234567', N'پیامک صف " & Db & "', 0, 0), (1, 101, N'0912', N'شماره کوتاه " & Db & "', 0, 0)")
        Dim row1 As Long = CLng(TestDatabase.Scalar(Cn, "SELECT MIN(RowID) FROM GN_SMSQueue"))
        ERP_Common.PublicVariables.CnString = Cn

        Dim frm As New SMSQueue.FrmMain
        Dim boxes As New List(Of String)
        ' Any message box (an error stops the engine with one) is closed and kept.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f IsNot frm AndAlso f.Visible Then boxes.Add(f.Text) : f.Close()
                               Next
                           End Sub
        t.Start()
        Try
            frm.Show()                      ' Load lists the company's unsent rows and reads the mechanism
            frm.TimerStartService.Stop()    ' no automatic engine start: the test runs one pass
            Assert.Equal(1, frm.cboSendSMS_Mechanism.SelectedIndex)
            Assert.Equal(2, frm.GridEX1.RowCount)

            frm.btnStart.Enabled = False    ' the engine's run flag, as Start_Service sets it
            frm.SendSMS_FromQueue()
        Finally
            t.Stop()
            frm.Close()
        End Try

        Assert.Empty(boxes)
        Assert.Equal(0, CInt(TestDatabase.Scalar(Cn, "SELECT COUNT(*) FROM GN_SMSQueue WHERE IsSended = 0")))
        ' Only the row with an 11-digit number went out; the other was marked sent without sending.
        Dim sent As String() = File.ReadAllLines(Environment.GetEnvironmentVariable("SMSWEBSERVICE_LOG")).Where(Function(l) l.Contains(Db)).ToArray()
        Assert.Single(sent)
        Assert.Equal({"30001234", "09121234567", row1.ToString, "پیامک صف " & Db}, sent(0).Split(ControlChars.Tab).Skip(2).ToArray())
    End Sub

    <Fact>
    Public Sub OnePassMarksAnInvalidElevenCharacterNumberSentAndGoesOn()
        Dim Cn As String = TestDatabase.Create("SMSQueueBadNumber")
        Dim Db As String = New SqlConnectionStringBuilder(Cn).InitialCatalog
        TestDatabase.Scalar(Cn, "UPDATE GN_AppSetting SET SendSMS_Mechanism = 1, SMSWebServiceUserName = N'demo', SMSWebServicePassword = N'demo', SMSWebServiceDedicatedNumber = N'30001234'")
        TestDatabase.Scalar(Cn, "INSERT INTO GN_SMSQueue (GN_Company_ID, GN_Fix_SMSQueueType_ID, MobileNumberTo, SMS_Text, IsSended, IsDelivered) VALUES " &
               "(1, 101, N'12345678901', N'شماره نادرست " & Db & "', 0, 0), (1, 101, N'09121234567', N'پیامک صف " & Db & "', 0, 0)")
        Dim row2 As Long = CLng(TestDatabase.Scalar(Cn, "SELECT MAX(RowID) FROM GN_SMSQueue"))
        ERP_Common.PublicVariables.CnString = Cn

        Dim frm As New SMSQueue.FrmMain
        Dim boxes As New List(Of String)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f IsNot frm AndAlso f.Visible Then boxes.Add(f.Text) : f.Close()
                               Next
                           End Sub
        t.Start()
        Try
            frm.Show()
            frm.TimerStartService.Stop()
            Assert.Equal(2, frm.GridEX1.RowCount)

            frm.btnStart.Enabled = False
            frm.SendSMS_FromQueue()
        Finally
            t.Stop()
            frm.Close()
        End Try

        ' The engine did not stop on the first row: no message, both rows left the queue, the second went out.
        Assert.Empty(boxes)
        Assert.Equal(0, CInt(TestDatabase.Scalar(Cn, "SELECT COUNT(*) FROM GN_SMSQueue WHERE IsSended = 0")))
        Dim sent As String() = File.ReadAllLines(Environment.GetEnvironmentVariable("SMSWEBSERVICE_LOG")).Where(Function(l) l.Contains(Db)).ToArray()
        Assert.Single(sent)
        Assert.Equal({"30001234", "09121234567", row2.ToString, "پیامک صف " & Db}, sent(0).Split(ControlChars.Tab).Skip(2).ToArray())
    End Sub

End Class
