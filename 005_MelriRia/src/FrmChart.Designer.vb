<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmChart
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
        Me.PanelTop = New DevComponents.DotNetBar.PanelEx
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.cboLabel = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX
        Me.cboValue = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.PanelChart = New System.Windows.Forms.Panel
        Me.PanelTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelTop
        '
        Me.PanelTop.Controls.Add(Me.LabelX1)
        Me.PanelTop.Controls.Add(Me.cboLabel)
        Me.PanelTop.Controls.Add(Me.LabelX2)
        Me.PanelTop.Controls.Add(Me.cboValue)
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTop.Location = New System.Drawing.Point(0, 0)
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(784, 34)
        Me.PanelTop.TabIndex = 0
        '
        'LabelX1
        '
        Me.LabelX1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX1.Location = New System.Drawing.Point(706, 7)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(72, 21)
        Me.LabelX1.TabIndex = 0
        Me.LabelX1.Text = "ستون عنوان"
        '
        'cboLabel
        '
        Me.cboLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboLabel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLabel.Location = New System.Drawing.Point(530, 7)
        Me.cboLabel.Name = "cboLabel"
        Me.cboLabel.Size = New System.Drawing.Size(170, 21)
        Me.cboLabel.TabIndex = 1
        '
        'LabelX2
        '
        Me.LabelX2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX2.Location = New System.Drawing.Point(452, 7)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(72, 21)
        Me.LabelX2.TabIndex = 2
        Me.LabelX2.Text = "ستون مقدار"
        '
        'cboValue
        '
        Me.cboValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboValue.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboValue.Location = New System.Drawing.Point(276, 7)
        Me.cboValue.Name = "cboValue"
        Me.cboValue.Size = New System.Drawing.Size(170, 21)
        Me.cboValue.TabIndex = 3
        '
        'PanelChart
        '
        Me.PanelChart.AutoScroll = True
        Me.PanelChart.BackColor = System.Drawing.Color.White
        Me.PanelChart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelChart.Location = New System.Drawing.Point(0, 34)
        Me.PanelChart.Name = "PanelChart"
        Me.PanelChart.Size = New System.Drawing.Size(784, 527)
        Me.PanelChart.TabIndex = 1
        '
        'FrmChart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.PanelChart)
        Me.Controls.Add(Me.PanelTop)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.KeyPreview = True
        Me.Name = "FrmChart"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "نمودار"
        Me.PanelTop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelTop As DevComponents.DotNetBar.PanelEx
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents cboLabel As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents cboValue As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents PanelChart As System.Windows.Forms.Panel
End Class
