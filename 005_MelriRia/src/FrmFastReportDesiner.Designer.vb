<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmFastReportDesiner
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
        Me.ToolBar = New DevComponents.DotNetBar.Bar
        Me.tolSave = New DevComponents.DotNetBar.ButtonItem
        Me.tolViewReport = New DevComponents.DotNetBar.ButtonItem
        Me.tolExit = New DevComponents.DotNetBar.ButtonItem
        Me.TreeDataSources = New System.Windows.Forms.TreeView
        Me.txtTemplate = New System.Windows.Forms.TextBox
        CType(Me.ToolBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolBar
        '
        Me.ToolBar.CanAutoHide = False
        Me.ToolBar.CanCustomize = False
        Me.ToolBar.CanDockBottom = False
        Me.ToolBar.CanDockLeft = False
        Me.ToolBar.CanDockRight = False
        Me.ToolBar.CanDockTab = False
        Me.ToolBar.CanDockTop = False
        Me.ToolBar.CanUndock = False
        Me.ToolBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.ToolBar.DockSide = DevComponents.DotNetBar.eDockSide.Document
        Me.ToolBar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.ToolBar.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.tolSave, Me.tolViewReport, Me.tolExit})
        Me.ToolBar.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar.Name = "ToolBar"
        Me.ToolBar.Size = New System.Drawing.Size(784, 33)
        Me.ToolBar.Stretch = True
        Me.ToolBar.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.ToolBar.TabIndex = 0
        Me.ToolBar.TabStop = False
        '
        'tolSave
        '
        Me.tolSave.Image = My.Resources.Resources.check2
        Me.tolSave.ImagePaddingHorizontal = 8
        Me.tolSave.Name = "tolSave"
        Me.tolSave.Text = "ذخیره قالب"
        Me.tolSave.Tooltip = "ذخیره قالب"
        '
        'tolViewReport
        '
        Me.tolViewReport.Image = My.Resources.Resources.printer2
        Me.tolViewReport.ImagePaddingHorizontal = 8
        Me.tolViewReport.Name = "tolViewReport"
        Me.tolViewReport.Text = "مشاهده گزارش"
        Me.tolViewReport.Tooltip = "مشاهده گزارش"
        '
        'tolExit
        '
        Me.tolExit.Image = My.Resources.Resources.Exit__24
        Me.tolExit.ImagePaddingHorizontal = 8
        Me.tolExit.Name = "tolExit"
        Me.tolExit.Text = "خروج"
        Me.tolExit.Tooltip = "خروج"
        '
        'TreeDataSources
        '
        Me.TreeDataSources.Dock = System.Windows.Forms.DockStyle.Right
        Me.TreeDataSources.Location = New System.Drawing.Point(584, 33)
        Me.TreeDataSources.Name = "TreeDataSources"
        Me.TreeDataSources.Size = New System.Drawing.Size(200, 528)
        Me.TreeDataSources.TabIndex = 2
        '
        'txtTemplate
        '
        Me.txtTemplate.AcceptsTab = True
        Me.txtTemplate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTemplate.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.txtTemplate.Location = New System.Drawing.Point(0, 33)
        Me.txtTemplate.Multiline = True
        Me.txtTemplate.Name = "txtTemplate"
        Me.txtTemplate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTemplate.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtTemplate.Size = New System.Drawing.Size(584, 528)
        Me.txtTemplate.TabIndex = 1
        Me.txtTemplate.WordWrap = False
        '
        'FrmFastReportDesiner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.txtTemplate)
        Me.Controls.Add(Me.TreeDataSources)
        Me.Controls.Add(Me.ToolBar)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.KeyPreview = True
        Me.Name = "FrmFastReportDesiner"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "طراحی گزارش"
        CType(Me.ToolBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolBar As DevComponents.DotNetBar.Bar
    Friend WithEvents tolSave As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolViewReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolExit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents TreeDataSources As System.Windows.Forms.TreeView
    Friend WithEvents txtTemplate As System.Windows.Forms.TextBox
End Class
