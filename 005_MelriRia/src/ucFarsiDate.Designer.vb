<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucFarsiDate
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.txtDate = New System.Windows.Forms.MaskedTextBox
        Me.btnSelectDate = New DevComponents.DotNetBar.ButtonX
        Me.SuspendLayout()
        '
        'txtDate
        '
        Me.txtDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDate.Location = New System.Drawing.Point(20, 0)
        Me.txtDate.Mask = "0000/00/00"
        Me.txtDate.Name = "txtDate"
        Me.txtDate.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.txtDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDate.Size = New System.Drawing.Size(72, 21)
        Me.txtDate.TabIndex = 0
        Me.txtDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtDate.TextMaskFormat = System.Windows.Forms.MaskFormat.IncludeLiterals
        '
        'btnSelectDate
        '
        Me.btnSelectDate.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSelectDate.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnSelectDate.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnSelectDate.Location = New System.Drawing.Point(0, 0)
        Me.btnSelectDate.Name = "btnSelectDate"
        Me.btnSelectDate.Size = New System.Drawing.Size(20, 21)
        Me.btnSelectDate.TabIndex = 1
        Me.btnSelectDate.TabStop = False
        Me.btnSelectDate.Text = "..."
        '
        'ucFarsiDate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txtDate)
        Me.Controls.Add(Me.btnSelectDate)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Name = "ucFarsiDate"
        Me.Size = New System.Drawing.Size(92, 21)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtDate As System.Windows.Forms.MaskedTextBox
    Friend WithEvents btnSelectDate As DevComponents.DotNetBar.ButtonX

End Class
