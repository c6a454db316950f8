<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSendSMS
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSendSMS))
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx
        Me.nudSleepBetweenMultipartSMS = New System.Windows.Forms.NumericUpDown
        Me.lblResult = New DevComponents.DotNetBar.LabelX
        Me.txtResult = New System.Windows.Forms.TextBox
        Me.cboComPort = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX
        Me.cboFrom = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.ComboItem3 = New DevComponents.Editors.ComboItem
        Me.ComboItem4 = New DevComponents.Editors.ComboItem
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX
        Me.lblMessageLength = New DevComponents.DotNetBar.LabelX
        Me.btnSend = New DevComponents.DotNetBar.ButtonX
        Me.lblLanguageMoreInfo = New DevComponents.DotNetBar.LabelX
        Me.cboLanguage = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.ComboItem1 = New DevComponents.Editors.ComboItem
        Me.ComboItem2 = New DevComponents.Editors.ComboItem
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX
        Me.txtUserData = New System.Windows.Forms.TextBox
        Me.txtTO = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.TimerReadPort = New System.Windows.Forms.Timer(Me.components)
        Me.PanelEx1.SuspendLayout()
        CType(Me.nudSleepBetweenMultipartSMS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.nudSleepBetweenMultipartSMS)
        Me.PanelEx1.Controls.Add(Me.lblResult)
        Me.PanelEx1.Controls.Add(Me.txtResult)
        Me.PanelEx1.Controls.Add(Me.cboComPort)
        Me.PanelEx1.Controls.Add(Me.LabelX4)
        Me.PanelEx1.Controls.Add(Me.cboFrom)
        Me.PanelEx1.Controls.Add(Me.LabelX3)
        Me.PanelEx1.Controls.Add(Me.lblMessageLength)
        Me.PanelEx1.Controls.Add(Me.btnSend)
        Me.PanelEx1.Controls.Add(Me.lblLanguageMoreInfo)
        Me.PanelEx1.Controls.Add(Me.cboLanguage)
        Me.PanelEx1.Controls.Add(Me.LabelX2)
        Me.PanelEx1.Controls.Add(Me.txtUserData)
        Me.PanelEx1.Controls.Add(Me.txtTO)
        Me.PanelEx1.Controls.Add(Me.LabelX1)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(608, 426)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 0
        '
        'nudSleepBetweenMultipartSMS
        '
        Me.nudSleepBetweenMultipartSMS.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudSleepBetweenMultipartSMS.Location = New System.Drawing.Point(510, 394)
        Me.nudSleepBetweenMultipartSMS.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.nudSleepBetweenMultipartSMS.Name = "nudSleepBetweenMultipartSMS"
        Me.nudSleepBetweenMultipartSMS.Size = New System.Drawing.Size(86, 23)
        Me.nudSleepBetweenMultipartSMS.TabIndex = 33
        Me.nudSleepBetweenMultipartSMS.Value = New Decimal(New Integer() {2000, 0, 0, 0})
        '
        'lblResult
        '
        Me.lblResult.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblResult.ForeColor = System.Drawing.Color.Maroon
        Me.lblResult.Location = New System.Drawing.Point(12, 394)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(492, 23)
        Me.lblResult.TabIndex = 32
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.BackColor = System.Drawing.SystemColors.Info
        Me.txtResult.Location = New System.Drawing.Point(12, 305)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ReadOnly = True
        Me.txtResult.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(492, 83)
        Me.txtResult.TabIndex = 31
        '
        'cboComPort
        '
        Me.cboComPort.DisplayMember = "Text"
        Me.cboComPort.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboComPort.ItemHeight = 17
        Me.cboComPort.Location = New System.Drawing.Point(12, 276)
        Me.cboComPort.Name = "cboComPort"
        Me.cboComPort.Size = New System.Drawing.Size(147, 23)
        Me.cboComPort.TabIndex = 30
        '
        'LabelX4
        '
        Me.LabelX4.Location = New System.Drawing.Point(165, 276)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(97, 23)
        Me.LabelX4.TabIndex = 29
        Me.LabelX4.Text = "پورت اتصال مودم"
        '
        'cboFrom
        '
        Me.cboFrom.DisplayMember = "Text"
        Me.cboFrom.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboFrom.ItemHeight = 17
        Me.cboFrom.Items.AddRange(New Object() {Me.ComboItem3, Me.ComboItem4})
        Me.cboFrom.Location = New System.Drawing.Point(12, 247)
        Me.cboFrom.Name = "cboFrom"
        Me.cboFrom.Size = New System.Drawing.Size(147, 23)
        Me.cboFrom.TabIndex = 28
        '
        'ComboItem3
        '
        Me.ComboItem3.Text = "9891100500"
        '
        'ComboItem4
        '
        Me.ComboItem4.Text = "9893580001400"
        '
        'LabelX3
        '
        Me.LabelX3.Location = New System.Drawing.Point(165, 247)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(97, 23)
        Me.LabelX3.TabIndex = 27
        Me.LabelX3.Text = "شماره مرکز پیام"
        '
        'lblMessageLength
        '
        Me.lblMessageLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMessageLength.Location = New System.Drawing.Point(510, 70)
        Me.lblMessageLength.Name = "lblMessageLength"
        Me.lblMessageLength.Size = New System.Drawing.Size(86, 23)
        Me.lblMessageLength.TabIndex = 26
        Me.lblMessageLength.Text = "0"
        '
        'btnSend
        '
        Me.btnSend.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSend.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.btnSend.Location = New System.Drawing.Point(429, 247)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(75, 23)
        Me.btnSend.TabIndex = 25
        Me.btnSend.Text = "ارسال"
        '
        'lblLanguageMoreInfo
        '
        Me.lblLanguageMoreInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.lblLanguageMoreInfo.Location = New System.Drawing.Point(139, 12)
        Me.lblLanguageMoreInfo.Name = "lblLanguageMoreInfo"
        Me.lblLanguageMoreInfo.Size = New System.Drawing.Size(212, 23)
        Me.lblLanguageMoreInfo.TabIndex = 24
        Me.lblLanguageMoreInfo.Text = "."
        '
        'cboLanguage
        '
        Me.cboLanguage.DisplayMember = "Text"
        Me.cboLanguage.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.ItemHeight = 17
        Me.cboLanguage.Items.AddRange(New Object() {Me.ComboItem1, Me.ComboItem2})
        Me.cboLanguage.Location = New System.Drawing.Point(12, 12)
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(121, 23)
        Me.cboLanguage.TabIndex = 23
        '
        'ComboItem1
        '
        Me.ComboItem1.Text = "پیامک فارسی"
        '
        'ComboItem2
        '
        Me.ComboItem2.Text = "پیامک انگلیسی"
        '
        'LabelX2
        '
        Me.LabelX2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX2.Location = New System.Drawing.Point(510, 41)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(86, 23)
        Me.LabelX2.TabIndex = 22
        Me.LabelX2.Text = "متن پیامک"
        '
        'txtUserData
        '
        Me.txtUserData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUserData.Location = New System.Drawing.Point(12, 41)
        Me.txtUserData.Multiline = True
        Me.txtUserData.Name = "txtUserData"
        Me.txtUserData.Size = New System.Drawing.Size(492, 200)
        Me.txtUserData.TabIndex = 21
        '
        'txtTO
        '
        Me.txtTO.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtTO.Border.Class = "TextBoxBorder"
        Me.txtTO.Location = New System.Drawing.Point(357, 12)
        Me.txtTO.Name = "txtTO"
        Me.txtTO.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTO.Size = New System.Drawing.Size(147, 23)
        Me.txtTO.TabIndex = 1
        '
        'LabelX1
        '
        Me.LabelX1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX1.Location = New System.Drawing.Point(510, 12)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(86, 23)
        Me.LabelX1.TabIndex = 0
        Me.LabelX1.Text = "شماره گیرنده"
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 19200
        Me.SerialPort1.DtrEnable = True
        '
        'TimerReadPort
        '
        Me.TimerReadPort.Enabled = True
        '
        'FrmSendSMS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(608, 426)
        Me.Controls.Add(Me.PanelEx1)
        Me.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "FrmSendSMS"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Text = "نرم افزار ارسال پیامک نمونه . محصولی از شرکت نمونه"
        Me.PanelEx1.ResumeLayout(False)
        Me.PanelEx1.PerformLayout()
        CType(Me.nudSleepBetweenMultipartSMS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents txtTO As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtUserData As System.Windows.Forms.TextBox
    Friend WithEvents cboLanguage As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboItem1 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem2 As DevComponents.Editors.ComboItem
    Friend WithEvents btnSend As DevComponents.DotNetBar.ButtonX
    Friend WithEvents lblLanguageMoreInfo As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblMessageLength As DevComponents.DotNetBar.LabelX
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents cboFrom As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboItem3 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem4 As DevComponents.Editors.ComboItem
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents cboComPort As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TimerReadPort As System.Windows.Forms.Timer
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents lblResult As DevComponents.DotNetBar.LabelX
    Friend WithEvents nudSleepBetweenMultipartSMS As System.Windows.Forms.NumericUpDown
End Class
