<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmFarsiDatePicker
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PanelHeader = New DevComponents.DotNetBar.PanelEx
        Me.lblMonth = New DevComponents.DotNetBar.LabelX
        Me.btnNextMonth = New DevComponents.DotNetBar.ButtonX
        Me.btnPrevMonth = New DevComponents.DotNetBar.ButtonX
        Me.tblDays = New System.Windows.Forms.TableLayoutPanel
        Me.PanelHeader.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelHeader
        '
        Me.PanelHeader.Controls.Add(Me.lblMonth)
        Me.PanelHeader.Controls.Add(Me.btnNextMonth)
        Me.PanelHeader.Controls.Add(Me.btnPrevMonth)
        Me.PanelHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelHeader.Location = New System.Drawing.Point(0, 0)
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New System.Drawing.Size(224, 26)
        Me.PanelHeader.TabIndex = 0
        '
        'lblMonth
        '
        Me.lblMonth.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMonth.Location = New System.Drawing.Point(26, 0)
        Me.lblMonth.Name = "lblMonth"
        Me.lblMonth.Size = New System.Drawing.Size(172, 26)
        Me.lblMonth.TabIndex = 2
        Me.lblMonth.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'btnNextMonth
        '
        Me.btnNextMonth.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnNextMonth.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnNextMonth.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnNextMonth.Location = New System.Drawing.Point(0, 0)
        Me.btnNextMonth.Name = "btnNextMonth"
        Me.btnNextMonth.Size = New System.Drawing.Size(26, 26)
        Me.btnNextMonth.TabIndex = 1
        Me.btnNextMonth.Text = "<"
        Me.btnNextMonth.Tooltip = "ماه بعد"
        '
        'btnPrevMonth
        '
        Me.btnPrevMonth.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnPrevMonth.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnPrevMonth.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnPrevMonth.Location = New System.Drawing.Point(198, 0)
        Me.btnPrevMonth.Name = "btnPrevMonth"
        Me.btnPrevMonth.Size = New System.Drawing.Size(26, 26)
        Me.btnPrevMonth.TabIndex = 0
        Me.btnPrevMonth.Text = ">"
        Me.btnPrevMonth.Tooltip = "ماه قبل"
        '
        'tblDays
        '
        Me.tblDays.ColumnCount = 7
        Me.tblDays.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblDays.Location = New System.Drawing.Point(0, 26)
        Me.tblDays.Name = "tblDays"
        Me.tblDays.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tblDays.RowCount = 7
        Me.tblDays.Size = New System.Drawing.Size(224, 180)
        Me.tblDays.TabIndex = 1
        '
        'FrmFarsiDatePicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(224, 206)
        Me.Controls.Add(Me.tblDays)
        Me.Controls.Add(Me.PanelHeader)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmFarsiDatePicker"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "انتخاب تاریخ"
        Me.PanelHeader.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelHeader As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblMonth As DevComponents.DotNetBar.LabelX
    Friend WithEvents btnNextMonth As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnPrevMonth As DevComponents.DotNetBar.ButtonX
    Friend WithEvents tblDays As System.Windows.Forms.TableLayoutPanel
End Class
