<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmRestoreDB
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmRestoreDB))
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.ReflectionImage2 = New DevComponents.DotNetBar.Controls.ReflectionImage()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.lblWait1 = New DevComponents.DotNetBar.LabelX()
        Me.UcProgress1 = New MelriRia.ucProgress()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.ReflectionImage1 = New DevComponents.DotNetBar.Controls.ReflectionImage()
        Me.cmdCancel = New DevComponents.DotNetBar.ButtonX()
        Me.cmdOk = New DevComponents.DotNetBar.ButtonX()
        Me.txtBackupPath_1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.cmdSelectBackUpPath_1 = New DevComponents.DotNetBar.ButtonX()
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.ReflectionImage2)
        Me.PanelEx1.Controls.Add(Me.LabelX3)
        Me.PanelEx1.Controls.Add(Me.LabelX2)
        Me.PanelEx1.Controls.Add(Me.lblWait1)
        Me.PanelEx1.Controls.Add(Me.UcProgress1)
        Me.PanelEx1.Controls.Add(Me.LabelX1)
        Me.PanelEx1.Controls.Add(Me.ReflectionImage1)
        Me.PanelEx1.Controls.Add(Me.cmdCancel)
        Me.PanelEx1.Controls.Add(Me.cmdOk)
        Me.PanelEx1.Controls.Add(Me.txtBackupPath_1)
        Me.PanelEx1.Controls.Add(Me.cmdSelectBackUpPath_1)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(533, 149)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 0
        '
        'ReflectionImage2
        '
        Me.ReflectionImage2.Image = My.Resources.Resources.warning
        Me.ReflectionImage2.Location = New System.Drawing.Point(497, 114)
        Me.ReflectionImage2.Name = "ReflectionImage2"
        Me.ReflectionImage2.Size = New System.Drawing.Size(31, 28)
        Me.ReflectionImage2.TabIndex = 62
        '
        'LabelX3
        '
        Me.LabelX3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.LabelX3.ForeColor = System.Drawing.Color.Maroon
        Me.LabelX3.Location = New System.Drawing.Point(11, 114)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(416, 21)
        Me.LabelX3.TabIndex = 61
        Me.LabelX3.Text = "با تایید این عملیات داده های همۀ شرکت ها بازیابی می شوند"
        '
        'LabelX2
        '
        Me.LabelX2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.LabelX2.ForeColor = System.Drawing.Color.Maroon
        Me.LabelX2.Location = New System.Drawing.Point(433, 114)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(57, 21)
        Me.LabelX2.TabIndex = 60
        Me.LabelX2.Text = "توجه مهم: "
        '
        'lblWait1
        '
        Me.lblWait1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.lblWait1.Location = New System.Drawing.Point(22, 62)
        Me.lblWait1.Name = "lblWait1"
        Me.lblWait1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblWait1.Size = New System.Drawing.Size(109, 19)
        Me.lblWait1.TabIndex = 59
        Me.lblWait1.Text = "Please wait..."
        Me.lblWait1.Visible = False
        '
        'UcProgress1
        '
        Me.UcProgress1.BackColor = System.Drawing.Color.Transparent
        Me.UcProgress1.Location = New System.Drawing.Point(7, 87)
        Me.UcProgress1.Name = "UcProgress1"
        Me.UcProgress1.Size = New System.Drawing.Size(144, 20)
        Me.UcProgress1.TabIndex = 1
        Me.UcProgress1.TimerInterval = 300
        Me.UcProgress1.Visible = False
        '
        'LabelX1
        '
        Me.LabelX1.Location = New System.Drawing.Point(252, 6)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(214, 23)
        Me.LabelX1.TabIndex = 58
        Me.LabelX1.Text = "انتخاب فایل پشتیبان ، جهت بازیابی اطلاعات"
        '
        'ReflectionImage1
        '
        Me.ReflectionImage1.Image = My.Resources.Resources.data_replace
        Me.ReflectionImage1.Location = New System.Drawing.Point(467, 4)
        Me.ReflectionImage1.Name = "ReflectionImage1"
        Me.ReflectionImage1.Size = New System.Drawing.Size(60, 81)
        Me.ReflectionImage1.TabIndex = 4
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.Blue
        Me.cmdCancel.Location = New System.Drawing.Point(310, 79)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "خروج"
        '
        'cmdOk
        '
        Me.cmdOk.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdOk.ColorTable = DevComponents.DotNetBar.eButtonColor.Blue
        Me.cmdOk.Location = New System.Drawing.Point(391, 79)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(75, 23)
        Me.cmdOk.TabIndex = 6
        Me.cmdOk.Text = "تائید"
        '
        'txtBackupPath_1
        '
        Me.txtBackupPath_1.BackColor = System.Drawing.SystemColors.Info
        '
        '
        '
        Me.txtBackupPath_1.Border.Class = "TextBoxBorder"
        Me.txtBackupPath_1.Location = New System.Drawing.Point(3, 35)
        Me.txtBackupPath_1.Name = "txtBackupPath_1"
        Me.txtBackupPath_1.ReadOnly = True
        Me.txtBackupPath_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtBackupPath_1.Size = New System.Drawing.Size(431, 21)
        Me.txtBackupPath_1.TabIndex = 2
        Me.txtBackupPath_1.TabStop = False
        '
        'cmdSelectBackUpPath_1
        '
        Me.cmdSelectBackUpPath_1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdSelectBackUpPath_1.ColorTable = DevComponents.DotNetBar.eButtonColor.Blue
        Me.cmdSelectBackUpPath_1.Location = New System.Drawing.Point(436, 35)
        Me.cmdSelectBackUpPath_1.Name = "cmdSelectBackUpPath_1"
        Me.cmdSelectBackUpPath_1.Size = New System.Drawing.Size(30, 21)
        Me.cmdSelectBackUpPath_1.TabIndex = 5
        Me.cmdSelectBackUpPath_1.Text = "..."
        '
        'FrmRestoreDB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(533, 149)
        Me.Controls.Add(Me.PanelEx1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmRestoreDB"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "بازیابی نسخه پشتیبان"
        Me.PanelEx1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents ReflectionImage1 As DevComponents.DotNetBar.Controls.ReflectionImage
    Friend WithEvents cmdCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cmdOk As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtBackupPath_1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents cmdSelectBackUpPath_1 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents UcProgress1 As MelriRia.ucProgress

    Friend WithEvents lblWait1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents ReflectionImage2 As DevComponents.DotNetBar.Controls.ReflectionImage
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX

End Class
