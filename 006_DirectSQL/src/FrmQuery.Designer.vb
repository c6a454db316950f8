<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmQuery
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmQuery))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.txtQuery = New System.Windows.Forms.TextBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabGrid = New System.Windows.Forms.TabPage()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.TabMessage = New System.Windows.Forms.TabPage()
        Me.txtMessages = New System.Windows.Forms.TextBox()
        Me.TabSerial = New System.Windows.Forms.TabPage()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtSerial_POS = New System.Windows.Forms.TextBox()
        Me.txtSerial_ERP = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.lblRowCounts = New System.Windows.Forms.Label()
        Me.cboExecuteOrSelect = New System.Windows.Forms.ComboBox()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabGrid.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabMessage.SuspendLayout()
        Me.TabSerial.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Location = New System.Drawing.Point(5, 77)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtQuery)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TabControl1)
        Me.SplitContainer1.Size = New System.Drawing.Size(774, 481)
        Me.SplitContainer1.SplitterDistance = 234
        Me.SplitContainer1.TabIndex = 1
        '
        'txtQuery
        '
        Me.txtQuery.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtQuery.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.txtQuery.Location = New System.Drawing.Point(0, 0)
        Me.txtQuery.Multiline = True
        Me.txtQuery.Name = "txtQuery"
        Me.txtQuery.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtQuery.Size = New System.Drawing.Size(770, 230)
        Me.txtQuery.TabIndex = 0
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabGrid)
        Me.TabControl1.Controls.Add(Me.TabMessage)
        Me.TabControl1.Controls.Add(Me.TabSerial)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(770, 239)
        Me.TabControl1.TabIndex = 1
        Me.TabControl1.TabStop = False
        '
        'TabGrid
        '
        Me.TabGrid.Controls.Add(Me.DataGridView1)
        Me.TabGrid.Location = New System.Drawing.Point(4, 22)
        Me.TabGrid.Name = "TabGrid"
        Me.TabGrid.Padding = New System.Windows.Forms.Padding(3)
        Me.TabGrid.Size = New System.Drawing.Size(762, 213)
        Me.TabGrid.TabIndex = 0
        Me.TabGrid.Text = "Result"
        Me.TabGrid.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.Location = New System.Drawing.Point(3, 3)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.Size = New System.Drawing.Size(756, 207)
        Me.DataGridView1.TabIndex = 0
        Me.DataGridView1.TabStop = False
        '
        'TabMessage
        '
        Me.TabMessage.Controls.Add(Me.txtMessages)
        Me.TabMessage.Location = New System.Drawing.Point(4, 22)
        Me.TabMessage.Name = "TabMessage"
        Me.TabMessage.Padding = New System.Windows.Forms.Padding(3)
        Me.TabMessage.Size = New System.Drawing.Size(762, 213)
        Me.TabMessage.TabIndex = 1
        Me.TabMessage.Text = "Mesages"
        Me.TabMessage.UseVisualStyleBackColor = True
        '
        'txtMessages
        '
        Me.txtMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessages.Location = New System.Drawing.Point(3, 3)
        Me.txtMessages.Multiline = True
        Me.txtMessages.Name = "txtMessages"
        Me.txtMessages.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMessages.Size = New System.Drawing.Size(756, 207)
        Me.txtMessages.TabIndex = 1
        Me.txtMessages.TabStop = False
        '
        'TabSerial
        '
        Me.TabSerial.Controls.Add(Me.Label3)
        Me.TabSerial.Controls.Add(Me.Label2)
        Me.TabSerial.Controls.Add(Me.txtSerial_POS)
        Me.TabSerial.Controls.Add(Me.txtSerial_ERP)
        Me.TabSerial.Location = New System.Drawing.Point(4, 22)
        Me.TabSerial.Name = "TabSerial"
        Me.TabSerial.Padding = New System.Windows.Forms.Padding(3)
        Me.TabSerial.Size = New System.Drawing.Size(762, 213)
        Me.TabSerial.TabIndex = 2
        Me.TabSerial.Text = "Serial"
        Me.TabSerial.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 36)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "POS Serial"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "ERP Serial"
        '
        'txtSerial_POS
        '
        Me.txtSerial_POS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSerial_POS.BackColor = System.Drawing.SystemColors.Info
        Me.txtSerial_POS.Location = New System.Drawing.Point(68, 33)
        Me.txtSerial_POS.Name = "txtSerial_POS"
        Me.txtSerial_POS.ReadOnly = True
        Me.txtSerial_POS.Size = New System.Drawing.Size(688, 21)
        Me.txtSerial_POS.TabIndex = 11
        Me.txtSerial_POS.TabStop = False
        '
        'txtSerial_ERP
        '
        Me.txtSerial_ERP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSerial_ERP.BackColor = System.Drawing.SystemColors.Info
        Me.txtSerial_ERP.Location = New System.Drawing.Point(68, 6)
        Me.txtSerial_ERP.Name = "txtSerial_ERP"
        Me.txtSerial_ERP.ReadOnly = True
        Me.txtSerial_ERP.Size = New System.Drawing.Size(688, 21)
        Me.txtSerial_ERP.TabIndex = 10
        Me.txtSerial_ERP.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Maroon
        Me.Label1.Location = New System.Drawing.Point(7, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Label1.Size = New System.Drawing.Size(451, 26)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "هشدار مهم : این نرم افزار برای رفع اشکال نرم افزارهای ما در مواقع بحرانی کاربرد دا" & _
            "رد" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " به هیچ عنوان بدون هماهنگی با تیم پشتیبانی از آن استفاده نکنید"
        '
        'btnRun
        '
        Me.btnRun.Location = New System.Drawing.Point(702, 48)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(75, 23)
        Me.btnRun.TabIndex = 3
        Me.btnRun.TabStop = False
        Me.btnRun.Text = "اجرای دستور"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'lblRowCounts
        '
        Me.lblRowCounts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRowCounts.Location = New System.Drawing.Point(677, 6)
        Me.lblRowCounts.Name = "lblRowCounts"
        Me.lblRowCounts.Size = New System.Drawing.Size(100, 20)
        Me.lblRowCounts.TabIndex = 8
        Me.lblRowCounts.Text = "Count : "
        '
        'cboExecuteOrSelect
        '
        Me.cboExecuteOrSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboExecuteOrSelect.FormattingEnabled = True
        Me.cboExecuteOrSelect.Items.AddRange(New Object() {"Select", "Execute"})
        Me.cboExecuteOrSelect.Location = New System.Drawing.Point(575, 50)
        Me.cboExecuteOrSelect.Name = "cboExecuteOrSelect"
        Me.cboExecuteOrSelect.Size = New System.Drawing.Size(121, 21)
        Me.cboExecuteOrSelect.TabIndex = 9
        '
        'FrmQuery
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.cboExecuteOrSelect)
        Me.Controls.Add(Me.lblRowCounts)
        Me.Controls.Add(Me.btnRun)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "FrmQuery"
        Me.Text = "اجرای مستقیم دستورات SQL بر روی پایگاه داده"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabGrid.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabMessage.ResumeLayout(False)
        Me.TabMessage.PerformLayout()
        Me.TabSerial.ResumeLayout(False)
        Me.TabSerial.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents txtQuery As System.Windows.Forms.TextBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabGrid As System.Windows.Forms.TabPage
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents TabMessage As System.Windows.Forms.TabPage
    Friend WithEvents txtMessages As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents lblRowCounts As System.Windows.Forms.Label
    Friend WithEvents cboExecuteOrSelect As System.Windows.Forms.ComboBox
    Friend WithEvents txtSerial_ERP As System.Windows.Forms.TextBox
    Friend WithEvents TabSerial As System.Windows.Forms.TabPage
    Friend WithEvents txtSerial_POS As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
