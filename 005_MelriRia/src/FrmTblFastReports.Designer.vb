<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmTblFastReports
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmTblFastReports))
        Dim GridEX1_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout
        Dim GridEX_FastReports_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout
        Me.PanelBackGround = New DevComponents.DotNetBar.PanelEx
        Me.LabelX14 = New DevComponents.DotNetBar.LabelX
        Me.txtDes = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX
        Me.txtRowName = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.Panel_FendebexServer = New DevComponents.DotNetBar.PanelEx
        Me.ProgressBarX_Download = New DevComponents.DotNetBar.Controls.ProgressBarX
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.btnCancel = New DevComponents.DotNetBar.ButtonX
        Me.btnSave = New DevComponents.DotNetBar.ButtonX
        Me.GridEX1 = New Janus.Windows.GridEX.GridEX
        Me.ToolBar = New DevComponents.DotNetBar.Bar
        Me.tolNew = New DevComponents.DotNetBar.ButtonItem
        Me.tolEdit = New DevComponents.DotNetBar.ButtonItem
        Me.tolDelete = New DevComponents.DotNetBar.ButtonItem
        Me.tolUploadReport = New DevComponents.DotNetBar.ButtonItem
        Me.ButtonItem1 = New DevComponents.DotNetBar.ButtonItem
        Me.tolDownloadReport = New DevComponents.DotNetBar.ButtonItem
        Me.tolViewReport = New DevComponents.DotNetBar.ButtonItem
        Me.tolDesignReport = New DevComponents.DotNetBar.ButtonItem
        Me.tolExit = New DevComponents.DotNetBar.ButtonItem
        Me.ProgressBarItem1 = New DevComponents.DotNetBar.ProgressBarItem
        Me.GridEX_FastReports = New Janus.Windows.GridEX.GridEX
        Me.PanelBackGround.SuspendLayout()
        Me.Panel_FendebexServer.SuspendLayout()
        CType(Me.GridEX1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ToolBar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridEX_FastReports, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelBackGround
        '
        Me.PanelBackGround.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelBackGround.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelBackGround.Controls.Add(Me.LabelX14)
        Me.PanelBackGround.Controls.Add(Me.txtDes)
        Me.PanelBackGround.Controls.Add(Me.LabelX2)
        Me.PanelBackGround.Controls.Add(Me.txtRowName)
        Me.PanelBackGround.Controls.Add(Me.Panel_FendebexServer)
        Me.PanelBackGround.Controls.Add(Me.ToolBar)
        Me.PanelBackGround.Controls.Add(Me.GridEX_FastReports)
        Me.PanelBackGround.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelBackGround.Location = New System.Drawing.Point(0, 0)
        Me.PanelBackGround.Name = "PanelBackGround"
        Me.PanelBackGround.Size = New System.Drawing.Size(784, 561)
        Me.PanelBackGround.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelBackGround.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelBackGround.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelBackGround.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelBackGround.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelBackGround.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelBackGround.Style.GradientAngle = 90
        Me.PanelBackGround.TabIndex = 2
        '
        'LabelX14
        '
        Me.LabelX14.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX14.Location = New System.Drawing.Point(725, 435)
        Me.LabelX14.Name = "LabelX14"
        Me.LabelX14.Size = New System.Drawing.Size(53, 19)
        Me.LabelX14.TabIndex = 43
        Me.LabelX14.Text = "توضیحات"
        '
        'txtDes
        '
        Me.txtDes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDes.BackColor = System.Drawing.SystemColors.Info
        '
        '
        '
        Me.txtDes.Border.Class = "TextBoxBorder"
        Me.txtDes.FocusHighlightEnabled = True
        Me.txtDes.Location = New System.Drawing.Point(3, 435)
        Me.txtDes.Multiline = True
        Me.txtDes.Name = "txtDes"
        Me.txtDes.ReadOnly = True
        Me.txtDes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDes.Size = New System.Drawing.Size(716, 120)
        Me.txtDes.TabIndex = 41
        Me.txtDes.TabStop = False
        '
        'LabelX2
        '
        Me.LabelX2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX2.Location = New System.Drawing.Point(725, 408)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(53, 21)
        Me.LabelX2.TabIndex = 42
        Me.LabelX2.Text = "نام گزارش"
        '
        'txtRowName
        '
        Me.txtRowName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRowName.BackColor = System.Drawing.SystemColors.Info
        '
        '
        '
        Me.txtRowName.Border.Class = "TextBoxBorder"
        Me.txtRowName.FocusHighlightEnabled = True
        Me.txtRowName.Location = New System.Drawing.Point(3, 408)
        Me.txtRowName.Name = "txtRowName"
        Me.txtRowName.ReadOnly = True
        Me.txtRowName.Size = New System.Drawing.Size(716, 21)
        Me.txtRowName.TabIndex = 40
        Me.txtRowName.TabStop = False
        '
        'Panel_FendebexServer
        '
        Me.Panel_FendebexServer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel_FendebexServer.CanvasColor = System.Drawing.SystemColors.Control
        Me.Panel_FendebexServer.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Panel_FendebexServer.Controls.Add(Me.ProgressBarX_Download)
        Me.Panel_FendebexServer.Controls.Add(Me.LabelX1)
        Me.Panel_FendebexServer.Controls.Add(Me.btnCancel)
        Me.Panel_FendebexServer.Controls.Add(Me.btnSave)
        Me.Panel_FendebexServer.Controls.Add(Me.GridEX1)
        Me.Panel_FendebexServer.Location = New System.Drawing.Point(3, 104)
        Me.Panel_FendebexServer.Name = "Panel_FendebexServer"
        Me.Panel_FendebexServer.Size = New System.Drawing.Size(778, 268)
        Me.Panel_FendebexServer.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.Panel_FendebexServer.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.Panel_FendebexServer.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.Panel_FendebexServer.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.Panel_FendebexServer.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.Panel_FendebexServer.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.Panel_FendebexServer.Style.GradientAngle = 90
        Me.Panel_FendebexServer.TabIndex = 3
        Me.Panel_FendebexServer.Visible = False
        '
        'ProgressBarX_Download
        '
        Me.ProgressBarX_Download.Location = New System.Drawing.Point(3, 3)
        Me.ProgressBarX_Download.Name = "ProgressBarX_Download"
        Me.ProgressBarX_Download.Size = New System.Drawing.Size(178, 23)
        Me.ProgressBarX_Download.TabIndex = 5
        Me.ProgressBarX_Download.Text = "ProgressBarX1"
        Me.ProgressBarX_Download.Visible = False
        '
        'LabelX1
        '
        Me.LabelX1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.LabelX1.ForeColor = System.Drawing.Color.Maroon
        Me.LabelX1.Location = New System.Drawing.Point(460, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(315, 23)
        Me.LabelX1.TabIndex = 4
        Me.LabelX1.Text = "لیست گزارشات موجود در سرور برای این بخش"
        '
        'btnCancel
        '
        Me.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnCancel.Location = New System.Drawing.Point(526, 236)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 28)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "انصراف"
        '
        'btnSave
        '
        Me.btnSave.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnSave.Image = My.Resources.Resources.download
        Me.btnSave.Location = New System.Drawing.Point(596, 236)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(179, 28)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "دانلود قالب های انتخاب شده"
        '
        'GridEX1
        '
        Me.GridEX1.AllowColumnDrag = False
        Me.GridEX1.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        Me.GridEX1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GridEX1.BuiltInTextsData = resources.GetString("GridEX1.BuiltInTextsData")
        GridEX1_DesignTimeLayout.LayoutString = resources.GetString("GridEX1_DesignTimeLayout.LayoutString")
        Me.GridEX1.DesignTimeLayout = GridEX1_DesignTimeLayout
        Me.GridEX1.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.GridEX1.GridLineStyle = Janus.Windows.GridEX.GridLineStyle.Solid
        Me.GridEX1.GroupByBoxVisible = False
        Me.GridEX1.Location = New System.Drawing.Point(3, 32)
        Me.GridEX1.Name = "GridEX1"
        Me.GridEX1.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Black
        Me.GridEX1.RecordNavigator = True
        Me.GridEX1.RowHeaderContent = Janus.Windows.GridEX.RowHeaderContent.RowPosition
        Me.GridEX1.RowHeaders = Janus.Windows.GridEX.InheritableBoolean.[True]
        Me.GridEX1.SelectionMode = Janus.Windows.GridEX.SelectionMode.MultipleSelection
        Me.GridEX1.Size = New System.Drawing.Size(772, 201)
        Me.GridEX1.TabIndex = 1
        Me.GridEX1.TabKeyBehavior = Janus.Windows.GridEX.TabKeyBehavior.NextCell
        Me.GridEX1.TotalRowFormatStyle.BackColor = System.Drawing.SystemColors.Info
        Me.GridEX1.TotalRowFormatStyle.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.GridEX1.TotalRowPosition = Janus.Windows.GridEX.TotalRowPosition.BottomFixed
        Me.GridEX1.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007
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
        Me.ToolBar.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.tolNew, Me.tolEdit, Me.tolDelete, Me.tolUploadReport, Me.ButtonItem1, Me.tolDownloadReport, Me.tolViewReport, Me.tolDesignReport, Me.tolExit, Me.ProgressBarItem1})
        Me.ToolBar.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar.Name = "ToolBar"
        Me.ToolBar.Size = New System.Drawing.Size(784, 33)
        Me.ToolBar.Stretch = True
        Me.ToolBar.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.ToolBar.TabIndex = 2
        Me.ToolBar.TabStop = False
        '
        'tolNew
        '
        Me.tolNew.Image = My.Resources.Resources.Add_241
        Me.tolNew.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolNew.ImagePaddingHorizontal = 8
        Me.tolNew.Name = "tolNew"
        Me.tolNew.Text = "افزودن"
        Me.tolNew.Tooltip = "افزودن"
        '
        'tolEdit
        '
        Me.tolEdit.Image = My.Resources.Resources.Edit_24
        Me.tolEdit.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolEdit.ImagePaddingHorizontal = 8
        Me.tolEdit.Name = "tolEdit"
        Me.tolEdit.Text = "ویرایش"
        Me.tolEdit.Tooltip = "ویرایش"
        '
        'tolDelete
        '
        Me.tolDelete.Image = My.Resources.Resources.Delete_24
        Me.tolDelete.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolDelete.ImagePaddingHorizontal = 8
        Me.tolDelete.Name = "tolDelete"
        Me.tolDelete.Text = "حذف"
        Me.tolDelete.Tooltip = "حذف"
        '
        'tolUploadReport
        '
        Me.tolUploadReport.Image = My.Resources.Resources.earth_add
        Me.tolUploadReport.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolUploadReport.ImagePaddingHorizontal = 8
        Me.tolUploadReport.Name = "tolUploadReport"
        Me.tolUploadReport.Text = "افزودن گزارش موجود به سرور جهت استفاده سایرین"
        Me.tolUploadReport.Tooltip = "افزودن گزارش موجود به سرور جهت استفاده سایرین"
        '
        'ButtonItem1
        '
        Me.ButtonItem1.Image = My.Resources.Resources.earth_preferences
        Me.ButtonItem1.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.ButtonItem1.ImagePaddingHorizontal = 8
        Me.ButtonItem1.Name = "ButtonItem1"
        Me.ButtonItem1.Text = "ویرایش گزارش موجود در سرور جهت استفاده سایرین"
        Me.ButtonItem1.Tooltip = "ویرایش گزارش موجود در سرور جهت استفاده سایرین"
        Me.ButtonItem1.Visible = False
        '
        'tolDownloadReport
        '
        Me.tolDownloadReport.Image = My.Resources.Resources.download
        Me.tolDownloadReport.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolDownloadReport.ImagePaddingHorizontal = 8
        Me.tolDownloadReport.Name = "tolDownloadReport"
        Me.tolDownloadReport.Text = "دریافت گزارش از سرور"
        Me.tolDownloadReport.Tooltip = "دریافت گزارش از سرور"
        '
        'tolViewReport
        '
        Me.tolViewReport.Image = My.Resources.Resources.printer2
        Me.tolViewReport.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolViewReport.ImagePaddingHorizontal = 8
        Me.tolViewReport.Name = "tolViewReport"
        Me.tolViewReport.Text = "مشاهده گزارش"
        Me.tolViewReport.Tooltip = "مشاهده گزارش"
        '
        'tolDesignReport
        '
        Me.tolDesignReport.Image = My.Resources.Resources.Documents_Check_24
        Me.tolDesignReport.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolDesignReport.ImagePaddingHorizontal = 8
        Me.tolDesignReport.Name = "tolDesignReport"
        Me.tolDesignReport.Text = "طراحی گزارش"
        Me.tolDesignReport.Tooltip = "طراحی گزارش"
        '
        'tolExit
        '
        Me.tolExit.Image = My.Resources.Resources.Exit__24
        Me.tolExit.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.tolExit.ImagePaddingHorizontal = 8
        Me.tolExit.Name = "tolExit"
        Me.tolExit.Text = "خروج"
        Me.tolExit.Tooltip = "خروج"
        '
        'ProgressBarItem1
        '
        Me.ProgressBarItem1.ChunkGradientAngle = 0.0!
        Me.ProgressBarItem1.MenuVisibility = DevComponents.DotNetBar.eMenuVisibility.VisibleAlways
        Me.ProgressBarItem1.Name = "ProgressBarItem1"
        Me.ProgressBarItem1.RecentlyUsed = False
        Me.ProgressBarItem1.Visible = False
        Me.ProgressBarItem1.Width = 200
        '
        'GridEX_FastReports
        '
        Me.GridEX_FastReports.AllowColumnDrag = False
        Me.GridEX_FastReports.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        Me.GridEX_FastReports.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GridEX_FastReports.BuiltInTextsData = resources.GetString("GridEX_FastReports.BuiltInTextsData")
        GridEX_FastReports_DesignTimeLayout.LayoutString = resources.GetString("GridEX_FastReports_DesignTimeLayout.LayoutString")
        Me.GridEX_FastReports.DesignTimeLayout = GridEX_FastReports_DesignTimeLayout
        Me.GridEX_FastReports.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.GridEX_FastReports.GridLineStyle = Janus.Windows.GridEX.GridLineStyle.Solid
        Me.GridEX_FastReports.GroupByBoxVisible = False
        Me.GridEX_FastReports.Location = New System.Drawing.Point(3, 34)
        Me.GridEX_FastReports.Name = "GridEX_FastReports"
        Me.GridEX_FastReports.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Black
        Me.GridEX_FastReports.RecordNavigator = True
        Me.GridEX_FastReports.RowHeaderContent = Janus.Windows.GridEX.RowHeaderContent.RowPosition
        Me.GridEX_FastReports.RowHeaders = Janus.Windows.GridEX.InheritableBoolean.[True]
        Me.GridEX_FastReports.SelectionMode = Janus.Windows.GridEX.SelectionMode.MultipleSelection
        Me.GridEX_FastReports.Size = New System.Drawing.Size(778, 368)
        Me.GridEX_FastReports.TabIndex = 0
        Me.GridEX_FastReports.TabKeyBehavior = Janus.Windows.GridEX.TabKeyBehavior.NextCell
        Me.GridEX_FastReports.TotalRowFormatStyle.BackColor = System.Drawing.SystemColors.Info
        Me.GridEX_FastReports.TotalRowFormatStyle.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.GridEX_FastReports.TotalRowPosition = Janus.Windows.GridEX.TotalRowPosition.BottomFixed
        Me.GridEX_FastReports.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007
        '
        'FrmTblFastReports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.PanelBackGround)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "FrmTblFastReports"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Text = "گزارشهای چاپی"
        Me.PanelBackGround.ResumeLayout(False)
        Me.Panel_FendebexServer.ResumeLayout(False)
        CType(Me.GridEX1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ToolBar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridEX_FastReports, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelBackGround As DevComponents.DotNetBar.PanelEx
    Friend WithEvents ToolBar As DevComponents.DotNetBar.Bar
    Friend WithEvents tolNew As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolEdit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolDelete As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolViewReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolDesignReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolExit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents GridEX_FastReports As Janus.Windows.GridEX.GridEX
    Friend WithEvents tolUploadReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolDownloadReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents Panel_FendebexServer As DevComponents.DotNetBar.PanelEx
    Friend WithEvents GridEX1 As Janus.Windows.GridEX.GridEX
    Friend WithEvents btnCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnSave As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents ButtonItem1 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ProgressBarX_Download As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents ProgressBarItem1 As DevComponents.DotNetBar.ProgressBarItem
    Friend WithEvents LabelX14 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtDes As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtRowName As DevComponents.DotNetBar.Controls.TextBoxX
End Class
