<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Me.components = New System.ComponentModel.Container()
        Dim GridEX_PrilaLia_Report_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        GridEX_PrilaLia_Report_DesignTimeLayout = New Janus.Windows.GridEX.GridEXLayout()
        Me.DotNetBarManager1 = New DevComponents.DotNetBar.DotNetBarManager(Me.components)
        Me.DockSite4 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite1 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite2 = New DevComponents.DotNetBar.DockSite()
        Me.Bar6 = New DevComponents.DotNetBar.Bar()
        Me.PanelDockContainer2 = New DevComponents.DotNetBar.PanelDockContainer()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.btnViewReport = New DevComponents.DotNetBar.ButtonX()
        Me.cboIsActive_PrilaLia_Report = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem1 = New DevComponents.Editors.ComboItem()
        Me.ComboItem2 = New DevComponents.Editors.ComboItem()
        Me.ComboItem3 = New DevComponents.Editors.ComboItem()
        Me.GridEX_PrilaLia_Report = New Janus.Windows.GridEX.GridEX()
        Me.txtSearch_PrilaLia_Report = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.PanelDockContainer1 = New DevComponents.DotNetBar.PanelDockContainer()
        Me.txtSearch = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.Panel_Fields = New DevComponents.DotNetBar.PanelEx()
        Me.DockContainerItem1 = New DevComponents.DotNetBar.DockContainerItem()
        Me.DockContainerItem2 = New DevComponents.DotNetBar.DockContainerItem()
        Me.DockSite8 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite5 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite6 = New DevComponents.DotNetBar.DockSite()
        Me.DockSite7 = New DevComponents.DotNetBar.DockSite()
        Me.Bar1 = New DevComponents.DotNetBar.Bar()
        Me.tolWindows = New DevComponents.DotNetBar.ButtonItem()
        Me.tolArrangeIcons = New DevComponents.DotNetBar.ButtonItem()
        Me.tolTileVertical = New DevComponents.DotNetBar.ButtonItem()
        Me.tolTileHorizontal = New DevComponents.DotNetBar.ButtonItem()
        Me.tolCascade = New DevComponents.DotNetBar.ButtonItem()
        Me.tolCloseAll = New DevComponents.DotNetBar.ButtonItem()
        Me.tolMinimizeAll = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuFrmBI = New DevComponents.DotNetBar.ButtonItem()
        Me.mnuExit = New DevComponents.DotNetBar.ButtonItem()
        Me.Bar2 = New DevComponents.DotNetBar.Bar()
        Me.MdiWindowListItem1 = New DevComponents.DotNetBar.MdiWindowListItem()
        Me.DockSite3 = New DevComponents.DotNetBar.DockSite()
        Me.Bar4 = New DevComponents.DotNetBar.Bar()
        Me.btnSoftwareVersion = New DevComponents.DotNetBar.ButtonItem()
        Me.DockSite2.SuspendLayout()
        CType(Me.Bar6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Bar6.SuspendLayout()
        Me.PanelDockContainer2.SuspendLayout()
        Me.PanelEx1.SuspendLayout()
        CType(Me.GridEX_PrilaLia_Report, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelDockContainer1.SuspendLayout()
        Me.DockSite7.SuspendLayout()
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Bar2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Bar4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DotNetBarManager1
        '
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.F1)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlC)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlA)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlV)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlX)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlZ)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.CtrlY)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.Del)
        Me.DotNetBarManager1.AutoDispatchShortcuts.Add(DevComponents.DotNetBar.eShortcut.Ins)
        Me.DotNetBarManager1.BottomDockSite = Me.DockSite4
        Me.DotNetBarManager1.DefinitionName = ""
        Me.DotNetBarManager1.EnableFullSizeDock = False
        Me.DotNetBarManager1.LeftDockSite = Me.DockSite1
        Me.DotNetBarManager1.ParentForm = Me
        Me.DotNetBarManager1.RightDockSite = Me.DockSite2
        Me.DotNetBarManager1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.DotNetBarManager1.ToolbarBottomDockSite = Me.DockSite8
        Me.DotNetBarManager1.ToolbarLeftDockSite = Me.DockSite5
        Me.DotNetBarManager1.ToolbarRightDockSite = Me.DockSite6
        Me.DotNetBarManager1.ToolbarTopDockSite = Me.DockSite7
        Me.DotNetBarManager1.TopDockSite = Me.DockSite3
        '
        'DockSite4
        '
        Me.DockSite4.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.DockSite4.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer()
        Me.DockSite4.Location = New System.Drawing.Point(0, 562)
        Me.DockSite4.Name = "DockSite4"
        Me.DockSite4.Size = New System.Drawing.Size(784, 0)
        Me.DockSite4.TabIndex = 15
        Me.DockSite4.TabStop = False
        '
        'DockSite1
        '
        Me.DockSite1.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite1.Dock = System.Windows.Forms.DockStyle.Left
        Me.DockSite1.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer()
        Me.DockSite1.Location = New System.Drawing.Point(0, 61)
        Me.DockSite1.Name = "DockSite1"
        Me.DockSite1.Size = New System.Drawing.Size(0, 501)
        Me.DockSite1.TabIndex = 12
        Me.DockSite1.TabStop = False
        '
        'DockSite2
        '
        Me.DockSite2.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite2.Controls.Add(Me.Bar6)
        Me.DockSite2.Dock = System.Windows.Forms.DockStyle.Right
        Me.DockSite2.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer(New DevComponents.DotNetBar.DocumentBaseContainer() {New DevComponents.DotNetBar.DocumentBarContainer(Me.Bar6, 213, 501)}, DevComponents.DotNetBar.eOrientation.Horizontal)
        Me.DockSite2.Location = New System.Drawing.Point(568, 61)
        Me.DockSite2.Name = "DockSite2"
        Me.DockSite2.Size = New System.Drawing.Size(216, 501)
        Me.DockSite2.TabIndex = 13
        Me.DockSite2.TabStop = False
        '
        'Bar6
        '
        Me.Bar6.AccessibleDescription = "DotNetBar Bar (Bar6)"
        Me.Bar6.AccessibleName = "DotNetBar Bar"
        Me.Bar6.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
        Me.Bar6.AutoSyncBarCaption = True
        Me.Bar6.CloseSingleTab = True
        Me.Bar6.Controls.Add(Me.PanelDockContainer2)
        Me.Bar6.Controls.Add(Me.PanelDockContainer1)
        Me.Bar6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Bar6.GrabHandleStyle = DevComponents.DotNetBar.eGrabHandleStyle.Caption
        Me.Bar6.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.DockContainerItem1, Me.DockContainerItem2})
        Me.Bar6.LayoutType = DevComponents.DotNetBar.eLayoutType.DockContainer
        Me.Bar6.Location = New System.Drawing.Point(3, 0)
        Me.Bar6.Name = "Bar6"
        Me.Bar6.SelectedDockTab = 1
        Me.Bar6.Size = New System.Drawing.Size(213, 501)
        Me.Bar6.Stretch = True
        Me.Bar6.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Bar6.TabIndex = 1
        Me.Bar6.TabStop = False
        Me.Bar6.Text = "گزارشات ذخیره شده"
        '
        'PanelDockContainer2
        '
        Me.PanelDockContainer2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelDockContainer2.Controls.Add(Me.PanelEx1)
        Me.PanelDockContainer2.Location = New System.Drawing.Point(3, 23)
        Me.PanelDockContainer2.Name = "PanelDockContainer2"
        Me.PanelDockContainer2.Size = New System.Drawing.Size(207, 450)
        '
        '
        '
        Me.PanelDockContainer2.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelDockContainer2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelDockContainer2.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelDockContainer2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelDockContainer2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelDockContainer2.Style.GradientAngle = 90
        Me.PanelDockContainer2.TabIndex = 0
        '
        'PanelEx1
        '
        Me.PanelEx1.AutoScroll = True
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.btnViewReport)
        Me.PanelEx1.Controls.Add(Me.cboIsActive_PrilaLia_Report)
        Me.PanelEx1.Controls.Add(Me.GridEX_PrilaLia_Report)
        Me.PanelEx1.Controls.Add(Me.txtSearch_PrilaLia_Report)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(207, 450)
        '
        '
        '
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 1
        '
        'btnViewReport
        '
        Me.btnViewReport.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnViewReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnViewReport.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnViewReport.Image = My.Resources.Resources.view1
        Me.btnViewReport.Location = New System.Drawing.Point(96, 28)
        Me.btnViewReport.Name = "btnViewReport"
        Me.btnViewReport.Size = New System.Drawing.Size(108, 21)
        Me.btnViewReport.TabIndex = 44
        Me.btnViewReport.TabStop = False
        Me.btnViewReport.Text = "نمایش گزارش"
        Me.btnViewReport.Tooltip = "نمایش گزارش انتخاب شده"
        '
        'cboIsActive_PrilaLia_Report
        '
        Me.cboIsActive_PrilaLia_Report.DisplayMember = "Text"
        Me.cboIsActive_PrilaLia_Report.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboIsActive_PrilaLia_Report.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboIsActive_PrilaLia_Report.ItemHeight = 15
        Me.cboIsActive_PrilaLia_Report.Items.AddRange(New Object() {Me.ComboItem1, Me.ComboItem2, Me.ComboItem3})
        Me.cboIsActive_PrilaLia_Report.Location = New System.Drawing.Point(3, 28)
        Me.cboIsActive_PrilaLia_Report.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.cboIsActive_PrilaLia_Report.Name = "cboIsActive_PrilaLia_Report"
        Me.cboIsActive_PrilaLia_Report.Size = New System.Drawing.Size(87, 21)
        Me.cboIsActive_PrilaLia_Report.TabIndex = 32
        Me.cboIsActive_PrilaLia_Report.TabStop = False
        '
        'ComboItem1
        '
        Me.ComboItem1.Image = My.Resources.Resources.check
        Me.ComboItem1.Text = "فعال"
        Me.ComboItem1.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem2
        '
        Me.ComboItem2.Image = My.Resources.Resources.delete
        Me.ComboItem2.Text = "غیرفعال"
        Me.ComboItem2.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem3
        '
        Me.ComboItem3.Image = My.Resources.Resources.scroll
        Me.ComboItem3.Text = "همه"
        Me.ComboItem3.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'GridEX_PrilaLia_Report
        '
        Me.GridEX_PrilaLia_Report.AllowColumnDrag = False
        Me.GridEX_PrilaLia_Report.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        Me.GridEX_PrilaLia_Report.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GridEX_PrilaLia_Report.BuiltInTextsData = resources.GetString("GridEX_PrilaLia_Report.BuiltInTextsData")
        Me.GridEX_PrilaLia_Report.CellToolTip = Janus.Windows.GridEX.CellToolTip.[False]
        GridEX_PrilaLia_Report_DesignTimeLayout.LayoutString = resources.GetString("GridEX_PrilaLia_Report_DesignTimeLayout.LayoutString")
        Me.GridEX_PrilaLia_Report.DesignTimeLayout = GridEX_PrilaLia_Report_DesignTimeLayout
        Me.GridEX_PrilaLia_Report.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.GridEX_PrilaLia_Report.GridLineStyle = Janus.Windows.GridEX.GridLineStyle.Solid
        Me.GridEX_PrilaLia_Report.GroupByBoxVisible = False
        Me.GridEX_PrilaLia_Report.GroupMode = Janus.Windows.GridEX.GroupMode.Collapsed
        Me.GridEX_PrilaLia_Report.GroupTotals = Janus.Windows.GridEX.GroupTotals.ExpandedGroups
        Me.GridEX_PrilaLia_Report.HideSelection = Janus.Windows.GridEX.HideSelection.Highlight
        Me.GridEX_PrilaLia_Report.Location = New System.Drawing.Point(3, 53)
        Me.GridEX_PrilaLia_Report.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GridEX_PrilaLia_Report.Name = "GridEX_PrilaLia_Report"
        Me.GridEX_PrilaLia_Report.RowHeaderContent = Janus.Windows.GridEX.RowHeaderContent.Both
        Me.GridEX_PrilaLia_Report.RowHeaders = Janus.Windows.GridEX.InheritableBoolean.[True]
        Me.GridEX_PrilaLia_Report.SelectionMode = Janus.Windows.GridEX.SelectionMode.MultipleSelection
        Me.GridEX_PrilaLia_Report.Size = New System.Drawing.Size(201, 394)
        Me.GridEX_PrilaLia_Report.TabIndex = 31
        Me.GridEX_PrilaLia_Report.TabKeyBehavior = Janus.Windows.GridEX.TabKeyBehavior.ControlNavigation
        Me.GridEX_PrilaLia_Report.TotalRowFormatStyle.BackColor = System.Drawing.SystemColors.Info
        Me.GridEX_PrilaLia_Report.TotalRowFormatStyle.FontBold = Janus.Windows.GridEX.TriState.[True]
        Me.GridEX_PrilaLia_Report.TotalRowPosition = Janus.Windows.GridEX.TotalRowPosition.BottomFixed
        Me.GridEX_PrilaLia_Report.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007
        '
        'txtSearch_PrilaLia_Report
        '
        Me.txtSearch_PrilaLia_Report.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtSearch_PrilaLia_Report.Border.Class = "TextBoxBorder"
        Me.txtSearch_PrilaLia_Report.FocusHighlightEnabled = True
        Me.txtSearch_PrilaLia_Report.Location = New System.Drawing.Point(3, 4)
        Me.txtSearch_PrilaLia_Report.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSearch_PrilaLia_Report.Name = "txtSearch_PrilaLia_Report"
        Me.txtSearch_PrilaLia_Report.Size = New System.Drawing.Size(201, 21)
        Me.txtSearch_PrilaLia_Report.TabIndex = 7
        Me.txtSearch_PrilaLia_Report.WatermarkFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.txtSearch_PrilaLia_Report.WatermarkText = "جستجوی نام گزارش"
        '
        'PanelDockContainer1
        '
        Me.PanelDockContainer1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelDockContainer1.Controls.Add(Me.txtSearch)
        Me.PanelDockContainer1.Controls.Add(Me.Panel_Fields)
        Me.PanelDockContainer1.Location = New System.Drawing.Point(3, 23)
        Me.PanelDockContainer1.Name = "PanelDockContainer1"
        Me.PanelDockContainer1.Size = New System.Drawing.Size(207, 450)
        '
        '
        '
        Me.PanelDockContainer1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelDockContainer1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelDockContainer1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelDockContainer1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelDockContainer1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelDockContainer1.Style.GradientAngle = 90
        Me.PanelDockContainer1.TabIndex = 0
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtSearch.Border.Class = "TextBoxBorder"
        Me.txtSearch.FocusHighlightEnabled = True
        Me.txtSearch.Location = New System.Drawing.Point(3, 4)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(201, 21)
        Me.txtSearch.TabIndex = 6
        Me.txtSearch.WatermarkFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.txtSearch.WatermarkText = "جستجوی نام فیلد"
        '
        'Panel_Fields
        '
        Me.Panel_Fields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel_Fields.AutoScroll = True
        Me.Panel_Fields.CanvasColor = System.Drawing.SystemColors.Control
        Me.Panel_Fields.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Panel_Fields.Location = New System.Drawing.Point(3, 28)
        Me.Panel_Fields.Name = "Panel_Fields"
        Me.Panel_Fields.Size = New System.Drawing.Size(201, 419)
        '
        '
        '
        Me.Panel_Fields.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.Panel_Fields.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBackground
        Me.Panel_Fields.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBackground2
        Me.Panel_Fields.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.Panel_Fields.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemBorder
        Me.Panel_Fields.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.Panel_Fields.Style.GradientAngle = 90
        Me.Panel_Fields.TabIndex = 0
        '
        'DockContainerItem1
        '
        Me.DockContainerItem1.Control = Me.PanelDockContainer1
        Me.DockContainerItem1.Name = "DockContainerItem1"
        Me.DockContainerItem1.Text = "فیلدهای اطلاعاتی"
        '
        'DockContainerItem2
        '
        Me.DockContainerItem2.Control = Me.PanelDockContainer2
        Me.DockContainerItem2.Name = "DockContainerItem2"
        Me.DockContainerItem2.Text = "گزارشات ذخیره شده"
        '
        'DockSite8
        '
        Me.DockSite8.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite8.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.DockSite8.Location = New System.Drawing.Point(0, 562)
        Me.DockSite8.Name = "DockSite8"
        Me.DockSite8.Size = New System.Drawing.Size(784, 0)
        Me.DockSite8.TabIndex = 19
        Me.DockSite8.TabStop = False
        '
        'DockSite5
        '
        Me.DockSite5.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite5.Dock = System.Windows.Forms.DockStyle.Left
        Me.DockSite5.Location = New System.Drawing.Point(0, 61)
        Me.DockSite5.Name = "DockSite5"
        Me.DockSite5.Size = New System.Drawing.Size(0, 501)
        Me.DockSite5.TabIndex = 16
        Me.DockSite5.TabStop = False
        '
        'DockSite6
        '
        Me.DockSite6.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite6.Dock = System.Windows.Forms.DockStyle.Right
        Me.DockSite6.Location = New System.Drawing.Point(784, 61)
        Me.DockSite6.Name = "DockSite6"
        Me.DockSite6.Size = New System.Drawing.Size(0, 501)
        Me.DockSite6.TabIndex = 17
        Me.DockSite6.TabStop = False
        '
        'DockSite7
        '
        Me.DockSite7.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite7.Controls.Add(Me.Bar1)
        Me.DockSite7.Controls.Add(Me.Bar2)
        Me.DockSite7.Dock = System.Windows.Forms.DockStyle.Top
        Me.DockSite7.Location = New System.Drawing.Point(0, 0)
        Me.DockSite7.Name = "DockSite7"
        Me.DockSite7.Size = New System.Drawing.Size(784, 61)
        Me.DockSite7.TabIndex = 18
        Me.DockSite7.TabStop = False
        '
        'Bar1
        '
        Me.Bar1.AccessibleDescription = "DotNetBar Bar (Bar1)"
        Me.Bar1.AccessibleName = "DotNetBar Bar"
        Me.Bar1.AccessibleRole = System.Windows.Forms.AccessibleRole.MenuBar
        Me.Bar1.CanCustomize = False
        Me.Bar1.DockSide = DevComponents.DotNetBar.eDockSide.Top
        Me.Bar1.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Bar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.tolWindows, Me.mnuFrmBI, Me.mnuExit})
        Me.Bar1.Location = New System.Drawing.Point(0, 0)
        Me.Bar1.MenuBar = True
        Me.Bar1.Name = "Bar1"
        Me.Bar1.Size = New System.Drawing.Size(784, 32)
        Me.Bar1.Stretch = True
        Me.Bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Bar1.TabIndex = 3
        Me.Bar1.TabStop = False
        Me.Bar1.Text = "Bar1"
        '
        'tolWindows
        '
        Me.tolWindows.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tolWindows.Image = My.Resources.Resources.window
        Me.tolWindows.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.tolWindows.ImagePaddingHorizontal = 8
        Me.tolWindows.Name = "tolWindows"
        Me.tolWindows.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.tolArrangeIcons, Me.tolTileVertical, Me.tolTileHorizontal, Me.tolCascade, Me.tolCloseAll, Me.tolMinimizeAll})
        Me.tolWindows.Tooltip = "نحوه نمایش فرمهای برنامه"
        '
        'tolArrangeIcons
        '
        Me.tolArrangeIcons.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tolArrangeIcons.Image = My.Resources.Resources.window
        Me.tolArrangeIcons.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.tolArrangeIcons.ImagePaddingHorizontal = 8
        Me.tolArrangeIcons.Name = "tolArrangeIcons"
        Me.tolArrangeIcons.Text = "مرتب سازی"
        '
        'tolTileVertical
        '
        Me.tolTileVertical.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tolTileVertical.Image = My.Resources.Resources.window_split_hor
        Me.tolTileVertical.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.tolTileVertical.ImagePaddingHorizontal = 8
        Me.tolTileVertical.Name = "tolTileVertical"
        Me.tolTileVertical.Text = "عمودی"
        '
        'tolTileHorizontal
        '
        Me.tolTileHorizontal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tolTileHorizontal.Image = My.Resources.Resources.window_split_ver
        Me.tolTileHorizontal.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.tolTileHorizontal.ImagePaddingHorizontal = 8
        Me.tolTileHorizontal.Name = "tolTileHorizontal"
        Me.tolTileHorizontal.Text = "افقی"
        '
        'tolCascade
        '
        Me.tolCascade.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tolCascade.Image = My.Resources.Resources.windows
        Me.tolCascade.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.tolCascade.ImagePaddingHorizontal = 8
        Me.tolCascade.Name = "tolCascade"
        Me.tolCascade.Text = "آبشاری"
        '
        'tolCloseAll
        '
        Me.tolCloseAll.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tolCloseAll.Image = My.Resources.Resources.window_delete
        Me.tolCloseAll.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.tolCloseAll.ImagePaddingHorizontal = 8
        Me.tolCloseAll.Name = "tolCloseAll"
        Me.tolCloseAll.Text = "بستن همه"
        '
        'tolMinimizeAll
        '
        Me.tolMinimizeAll.Image = My.Resources.Resources.minimize_24
        Me.tolMinimizeAll.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.tolMinimizeAll.ImagePaddingHorizontal = 8
        Me.tolMinimizeAll.Name = "tolMinimizeAll"
        Me.tolMinimizeAll.Text = "کوچک کردن همه"
        '
        'mnuFrmBI
        '
        Me.mnuFrmBI.Image = My.Resources.Resources.presentation_chart1
        Me.mnuFrmBI.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.mnuFrmBI.ImagePaddingHorizontal = 8
        Me.mnuFrmBI.Name = "mnuFrmBI"
        Me.mnuFrmBI.Text = "هوش تجاری راهکار"
        Me.mnuFrmBI.Tooltip = "هوش تجاری راهکار"
        '
        'mnuExit
        '
        Me.mnuExit.Image = My.Resources.Resources.arrow_left_blue2
        Me.mnuExit.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.mnuExit.ImagePaddingHorizontal = 8
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Text = "خروج"
        Me.mnuExit.Tooltip = "خروج"
        '
        'Bar2
        '
        Me.Bar2.AccessibleDescription = "DotNetBar Bar (Bar2)"
        Me.Bar2.AccessibleName = "DotNetBar Bar"
        Me.Bar2.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
        Me.Bar2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Bar2.DockLine = 1
        Me.Bar2.DockSide = DevComponents.DotNetBar.eDockSide.Top
        Me.Bar2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Bar2.GrabHandleStyle = DevComponents.DotNetBar.eGrabHandleStyle.ResizeHandle
        Me.Bar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.MdiWindowListItem1})
        Me.Bar2.Location = New System.Drawing.Point(0, 34)
        Me.Bar2.Name = "Bar2"
        Me.Bar2.Size = New System.Drawing.Size(784, 27)
        Me.Bar2.Stretch = True
        Me.Bar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Bar2.TabIndex = 1
        Me.Bar2.TabStop = False
        Me.Bar2.Text = "Bar2"
        '
        'MdiWindowListItem1
        '
        Me.MdiWindowListItem1.Name = "MdiWindowListItem1"
        Me.MdiWindowListItem1.ShowWindowIcons = True
        '
        'DockSite3
        '
        Me.DockSite3.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
        Me.DockSite3.Dock = System.Windows.Forms.DockStyle.Top
        Me.DockSite3.DocumentDockContainer = New DevComponents.DotNetBar.DocumentDockContainer()
        Me.DockSite3.Location = New System.Drawing.Point(0, 61)
        Me.DockSite3.Name = "DockSite3"
        Me.DockSite3.Size = New System.Drawing.Size(784, 0)
        Me.DockSite3.TabIndex = 14
        Me.DockSite3.TabStop = False
        '
        'Bar4
        '
        Me.Bar4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Bar4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Bar4.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnSoftwareVersion})
        Me.Bar4.Location = New System.Drawing.Point(0, 537)
        Me.Bar4.Name = "Bar4"
        Me.Bar4.Size = New System.Drawing.Size(568, 25)
        Me.Bar4.Stretch = True
        Me.Bar4.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Bar4.TabIndex = 20
        Me.Bar4.TabStop = False
        Me.Bar4.Text = "Bar4"
        '
        'btnSoftwareVersion
        '
        Me.btnSoftwareVersion.ImageListSizeSelection = DevComponents.DotNetBar.eButtonImageListSelection.NotSet
        Me.btnSoftwareVersion.ImagePaddingHorizontal = 8
        Me.btnSoftwareVersion.Name = "btnSoftwareVersion"
        Me.btnSoftwareVersion.Text = "نسخه برنامه"
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 562)
        Me.Controls.Add(Me.Bar4)
        Me.Controls.Add(Me.DockSite2)
        Me.Controls.Add(Me.DockSite1)
        Me.Controls.Add(Me.DockSite3)
        Me.Controls.Add(Me.DockSite4)
        Me.Controls.Add(Me.DockSite5)
        Me.Controls.Add(Me.DockSite6)
        Me.Controls.Add(Me.DockSite7)
        Me.Controls.Add(Me.DockSite8)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.KeyPreview = True
        Me.Name = "FrmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "نرم افزار هوش تجاری راهکار"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.DockSite2.ResumeLayout(False)
        CType(Me.Bar6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Bar6.ResumeLayout(False)
        Me.PanelDockContainer2.ResumeLayout(False)
        Me.PanelEx1.ResumeLayout(False)
        CType(Me.GridEX_PrilaLia_Report, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelDockContainer1.ResumeLayout(False)
        Me.DockSite7.ResumeLayout(False)
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Bar2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Bar4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DotNetBarManager1 As DevComponents.DotNetBar.DotNetBarManager
    Friend WithEvents DockSite4 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite1 As DevComponents.DotNetBar.DockSite
    Friend WithEvents Bar4 As DevComponents.DotNetBar.Bar
    Friend WithEvents DockSite2 As DevComponents.DotNetBar.DockSite
    Friend WithEvents Bar6 As DevComponents.DotNetBar.Bar
    Friend WithEvents PanelDockContainer1 As DevComponents.DotNetBar.PanelDockContainer
    Friend WithEvents DockContainerItem1 As DevComponents.DotNetBar.DockContainerItem
    Friend WithEvents DockSite3 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite5 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite6 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite7 As DevComponents.DotNetBar.DockSite
    Friend WithEvents Bar2 As DevComponents.DotNetBar.Bar
    Friend WithEvents MdiWindowListItem1 As DevComponents.DotNetBar.MdiWindowListItem
    Friend WithEvents DockSite8 As DevComponents.DotNetBar.DockSite
    Friend WithEvents Panel_Fields As DevComponents.DotNetBar.PanelEx
    Friend WithEvents txtSearch As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents Bar1 As DevComponents.DotNetBar.Bar
    Friend WithEvents mnuFrmBI As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuExit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolWindows As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolArrangeIcons As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolTileVertical As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolTileHorizontal As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolCascade As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolCloseAll As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents tolMinimizeAll As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnSoftwareVersion As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents PanelDockContainer2 As DevComponents.DotNetBar.PanelDockContainer
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents txtSearch_PrilaLia_Report As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents DockContainerItem2 As DevComponents.DotNetBar.DockContainerItem
    Friend WithEvents GridEX_PrilaLia_Report As Janus.Windows.GridEX.GridEX
    Friend WithEvents cboIsActive_PrilaLia_Report As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboItem1 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem2 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem3 As DevComponents.Editors.ComboItem
    Friend WithEvents btnViewReport As DevComponents.DotNetBar.ButtonX

End Class
