Partial Class FrmBI
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmBI))
        Dim GridEX1_Layout_0 As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout
        Dim ChartArea1 As Dundas.Charting.WinControl.ChartArea = New Dundas.Charting.WinControl.ChartArea
        Dim Legend1 As Dundas.Charting.WinControl.Legend = New Dundas.Charting.WinControl.Legend
        Dim Series1 As Dundas.Charting.WinControl.Series = New Dundas.Charting.WinControl.Series
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx
        Me.Bar1 = New DevComponents.DotNetBar.Bar
        Me.btnShowHideSplitContainer = New DevComponents.DotNetBar.ButtonItem
        Me.btnGridView = New DevComponents.DotNetBar.ButtonItem
        Me.btnChartView = New DevComponents.DotNetBar.ButtonItem
        Me.btnGridEXGroupBoxVisible = New DevComponents.DotNetBar.ButtonItem
        Me.btnSaveReport = New DevComponents.DotNetBar.ButtonItem
        Me.btnSaveReportAs = New DevComponents.DotNetBar.ButtonItem
        Me.btnPrint = New DevComponents.DotNetBar.ButtonItem
        Me.ProgressBarItem1 = New DevComponents.DotNetBar.ProgressBarItem
        Me.UcGridToolBar1 = New MelriRia.ucGridToolBar
        Me.GridEX1 = New Janus.Windows.GridEX.GridEX
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.PanelEx2 = New DevComponents.DotNetBar.PanelEx
        Me.chkIsActive = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.txtRowName = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.PanelEx_dtColumns_Filter = New DevComponents.DotNetBar.PanelEx
        Me.btnFilter_dtColumns_Filter = New DevComponents.DotNetBar.ButtonX
        Me.cboFilter_dtColumns_Filter = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.ComboItem10 = New DevComponents.Editors.ComboItem
        Me.ComboItem11 = New DevComponents.Editors.ComboItem
        Me.ComboItem12 = New DevComponents.Editors.ComboItem
        Me.btnDelete_dtColumns_Filter = New DevComponents.DotNetBar.ButtonX
        Me.cbo_dtColumns_Filter = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.PanelEx_Filter = New DevComponents.DotNetBar.PanelEx
        Me.PanelEx_dtColumns_Columns = New DevComponents.DotNetBar.PanelEx
        Me.btnFilter_dtColumns_Columns = New DevComponents.DotNetBar.ButtonX
        Me.cboFilter_dtColumns_Columns = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.ComboItem4 = New DevComponents.Editors.ComboItem
        Me.ComboItem5 = New DevComponents.Editors.ComboItem
        Me.ComboItem6 = New DevComponents.Editors.ComboItem
        Me.btnDelete_dtColumns_Columns = New DevComponents.DotNetBar.ButtonX
        Me.cbo_dtColumns_Columns = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.PanelEx_Rows = New DevComponents.DotNetBar.PanelEx
        Me.PanelEx_dtColumns_Data = New DevComponents.DotNetBar.PanelEx
        Me.btnSaveAggregateFunction = New DevComponents.DotNetBar.ButtonX
        Me.cboAggregateFunction = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.ComboItem16 = New DevComponents.Editors.ComboItem
        Me.ComboItem18 = New DevComponents.Editors.ComboItem
        Me.ComboItem17 = New DevComponents.Editors.ComboItem
        Me.ComboItem19 = New DevComponents.Editors.ComboItem
        Me.ComboItem20 = New DevComponents.Editors.ComboItem
        Me.btnFilter_dtColumns_Data = New DevComponents.DotNetBar.ButtonX
        Me.cboFilter_dtColumns_Data = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.ComboItem7 = New DevComponents.Editors.ComboItem
        Me.ComboItem8 = New DevComponents.Editors.ComboItem
        Me.ComboItem9 = New DevComponents.Editors.ComboItem
        Me.btnDelete_dtColumns_Data = New DevComponents.DotNetBar.ButtonX
        Me.cbo_dtColumns_Data = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.PanelEx_Data = New DevComponents.DotNetBar.PanelEx
        Me.PanelEx_dtColumns_Rows = New DevComponents.DotNetBar.PanelEx
        Me.btnFilter_dtColumns_Rows = New DevComponents.DotNetBar.ButtonX
        Me.cboFilter_dtColumns_Rows = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.ComboItem3 = New DevComponents.Editors.ComboItem
        Me.ComboItem1 = New DevComponents.Editors.ComboItem
        Me.ComboItem2 = New DevComponents.Editors.ComboItem
        Me.btnDelete_dtColumns_Rows = New DevComponents.DotNetBar.ButtonX
        Me.cbo_dtColumns_Rows = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.PanelEx_Columns = New DevComponents.DotNetBar.PanelEx
        Me.UcBI_AdvancedFiltering1 = New PrilaLia.ucBI_AdvancedFiltering
        Me.UcBI_BasicFiltering1 = New PrilaLia.ucBI_BasicFiltering
        Me.Chart1 = New Dundas.Charting.WinControl.Chart
        Me.PanelEx1.SuspendLayout()
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridEX1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.PanelEx2.SuspendLayout()
        Me.PanelEx_dtColumns_Filter.SuspendLayout()
        Me.PanelEx_dtColumns_Columns.SuspendLayout()
        Me.PanelEx_dtColumns_Data.SuspendLayout()
        Me.PanelEx_dtColumns_Rows.SuspendLayout()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.Bar1)
        Me.PanelEx1.Controls.Add(Me.UcGridToolBar1)
        Me.PanelEx1.Controls.Add(Me.SplitContainer1)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(784, 562)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 0
        '
        'Bar1
        '
        Me.Bar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Bar1.DockSide = DevComponents.DotNetBar.eDockSide.Document
        Me.Bar1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Bar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnShowHideSplitContainer, Me.btnGridView, Me.btnChartView, Me.btnGridEXGroupBoxVisible, Me.btnSaveReport, Me.btnSaveReportAs, Me.btnPrint, Me.ProgressBarItem1})
        Me.Bar1.Location = New System.Drawing.Point(0, 33)
        Me.Bar1.Name = "Bar1"
        Me.Bar1.Size = New System.Drawing.Size(784, 33)
        Me.Bar1.Stretch = True
        Me.Bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Bar1.TabIndex = 41
        Me.Bar1.TabStop = False
        Me.Bar1.Text = "Bar1"
        '
        'btnShowHideSplitContainer
        '
        Me.btnShowHideSplitContainer.Checked = True
        Me.btnShowHideSplitContainer.Image = My.Resources.Resources.window_split_ver
        Me.btnShowHideSplitContainer.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnShowHideSplitContainer.ImagePaddingHorizontal = 8
        Me.btnShowHideSplitContainer.Name = "btnShowHideSplitContainer"
        Me.btnShowHideSplitContainer.Tooltip = "نمایش جزئیات"
        '
        'btnGridView
        '
        Me.btnGridView.Checked = True
        Me.btnGridView.Image = My.Resources.Resources.table
        Me.btnGridView.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnGridView.ImagePaddingHorizontal = 8
        Me.btnGridView.Name = "btnGridView"
        Me.btnGridView.Tooltip = "نمایش اطلاعات بصورت جدول"
        '
        'btnChartView
        '
        Me.btnChartView.Image = My.Resources.Resources.column_chart
        Me.btnChartView.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnChartView.ImagePaddingHorizontal = 8
        Me.btnChartView.Name = "btnChartView"
        Me.btnChartView.Tooltip = "نمایش اطلاعات بصورت نمودار"
        '
        'btnGridEXGroupBoxVisible
        '
        Me.btnGridEXGroupBoxVisible.Image = My.Resources.Resources.branch
        Me.btnGridEXGroupBoxVisible.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnGridEXGroupBoxVisible.ImagePaddingHorizontal = 8
        Me.btnGridEXGroupBoxVisible.Name = "btnGridEXGroupBoxVisible"
        Me.btnGridEXGroupBoxVisible.Tooltip = "امکان گروه بندی اطلاعات"
        '
        'btnSaveReport
        '
        Me.btnSaveReport.Image = My.Resources.Resources.disk_blue1
        Me.btnSaveReport.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnSaveReport.ImagePaddingHorizontal = 8
        Me.btnSaveReport.Name = "btnSaveReport"
        Me.btnSaveReport.Tooltip = "ذخیره گزارش"
        '
        'btnSaveReportAs
        '
        Me.btnSaveReportAs.Image = My.Resources.Resources.disk_blue_window
        Me.btnSaveReportAs.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnSaveReportAs.ImagePaddingHorizontal = 8
        Me.btnSaveReportAs.Name = "btnSaveReportAs"
        Me.btnSaveReportAs.Tooltip = "ذخیره گزارش با نام جدید"
        Me.btnSaveReportAs.Visible = False
        '
        'btnPrint
        '
        Me.btnPrint.Image = My.Resources.Resources.printer2
        Me.btnPrint.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnPrint.ImagePaddingHorizontal = 8
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Tooltip = "چاپ اطلاعات"
        Me.btnPrint.Visible = False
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
        'UcGridToolBar1
        '
        Me.UcGridToolBar1.BackColor = System.Drawing.Color.Transparent
        Me.UcGridToolBar1.btnChart_Visible = True
        Me.UcGridToolBar1.btnChartImage = CType(resources.GetObject("UcGridToolBar1.btnChartImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnDelete_Visible = False
        Me.UcGridToolBar1.btnDeleteImage = CType(resources.GetObject("UcGridToolBar1.btnDeleteImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnEdit_Visible = False
        Me.UcGridToolBar1.btnEditImage = CType(resources.GetObject("UcGridToolBar1.btnEditImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnExit_Visible = True
        Me.UcGridToolBar1.btnExitImage = CType(resources.GetObject("UcGridToolBar1.btnExitImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnFastReports_Visible = True
        Me.UcGridToolBar1.btnFastReportsImage = CType(resources.GetObject("UcGridToolBar1.btnFastReportsImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnGridSettings_Visible = False
        Me.UcGridToolBar1.btnGridSettingsImage = CType(resources.GetObject("UcGridToolBar1.btnGridSettingsImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnNew_Visible = False
        Me.UcGridToolBar1.btnNewImage = CType(resources.GetObject("UcGridToolBar1.btnNewImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnPrintGrid_Visible = True
        Me.UcGridToolBar1.btnPrintGridImage = CType(resources.GetObject("UcGridToolBar1.btnPrintGridImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnSaveXls_Visible = True
        Me.UcGridToolBar1.btnSaveXLSImage = CType(resources.GetObject("UcGridToolBar1.btnSaveXLSImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnSearch_Visible = False
        Me.UcGridToolBar1.btnSearchImage = CType(resources.GetObject("UcGridToolBar1.btnSearchImage"), System.Drawing.Image)
        Me.UcGridToolBar1.btnView_Visible = False
        Me.UcGridToolBar1.btnViewImage = CType(resources.GetObject("UcGridToolBar1.btnViewImage"), System.Drawing.Image)
        Me.UcGridToolBar1.ConnectionString = Nothing
        Me.UcGridToolBar1.CurrentLanguage = MelriRia.Enums.Language.Persian
        Me.UcGridToolBar1.DataTableChart = Nothing
        Me.UcGridToolBar1.DataTableFastReport = Nothing
        Me.UcGridToolBar1.DataTableFastReportParams = Nothing
        Me.UcGridToolBar1.DataTableFastReports = Nothing
        Me.UcGridToolBar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.UcGridToolBar1.Enabled = False
        Me.UcGridToolBar1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.UcGridToolBar1.Grid_EX = Me.GridEX1
        Me.UcGridToolBar1.Location = New System.Drawing.Point(0, 0)
        Me.UcGridToolBar1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.UcGridToolBar1.Name = "UcGridToolBar1"
        Me.UcGridToolBar1.OwenerForm = Me
        Me.UcGridToolBar1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.UcGridToolBar1.Size = New System.Drawing.Size(784, 33)
        Me.UcGridToolBar1.TabIndex = 40
        Me.UcGridToolBar1.tolDeleteVisible = True
        Me.UcGridToolBar1.tolDesignReportVisible = True
        Me.UcGridToolBar1.tolEditVisible = True
        Me.UcGridToolBar1.tolNewVisible = True
        Me.UcGridToolBar1.UniqName = Nothing
        Me.UcGridToolBar1.UniqNameReport = Nothing
        '
        'GridEX1
        '
        Me.GridEX1.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        Me.GridEX1.AllowRemoveColumns = Janus.Windows.GridEX.InheritableBoolean.[True]
        Me.GridEX1.BuiltInTextsData = resources.GetString("GridEX1.BuiltInTextsData")
        Me.GridEX1.CellToolTip = Janus.Windows.GridEX.CellToolTip.ColumnValue
        GridEX1_Layout_0.LayoutString = "<GridEXLayoutData><RootTable><GroupCondition /><TableHeaderFormatStyle><TextAlig" & _
            "nment>Center</TextAlignment></TableHeaderFormatStyle></RootTable></GridEXLayoutDa" & _
            "ta>"
        Me.GridEX1.DesignTimeLayout = GridEX1_Layout_0
        Me.GridEX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridEX1.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.GridEX1.GridLineStyle = Janus.Windows.GridEX.GridLineStyle.Solid
        Me.GridEX1.GroupByBoxVisible = False
        Me.GridEX1.GroupTotals = Janus.Windows.GridEX.GroupTotals.ExpandedOnly
        Me.GridEX1.HideColumnsWhenGrouped = Janus.Windows.GridEX.InheritableBoolean.[True]
        Me.GridEX1.HideSelection = Janus.Windows.GridEX.HideSelection.Highlight
        Me.GridEX1.Location = New System.Drawing.Point(0, 0)
        Me.GridEX1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GridEX1.Name = "GridEX1"
        Me.GridEX1.RecordNavigator = True
        Me.GridEX1.RowHeaderContent = Janus.Windows.GridEX.RowHeaderContent.CurrentRowPointer
        Me.GridEX1.RowHeaders = Janus.Windows.GridEX.InheritableBoolean.[True]
        Me.GridEX1.SelectionMode = Janus.Windows.GridEX.SelectionMode.MultipleSelection
        Me.GridEX1.Size = New System.Drawing.Size(780, 328)
        Me.GridEX1.TabIndex = 29
        Me.GridEX1.TabKeyBehavior = Janus.Windows.GridEX.TabKeyBehavior.ControlNavigation
        Me.GridEX1.TotalRow = Janus.Windows.GridEX.InheritableBoolean.[True]
        Me.GridEX1.TotalRowFormatStyle.BackColor = System.Drawing.SystemColors.Info
        Me.GridEX1.TotalRowFormatStyle.FontBold = Janus.Windows.GridEX.TriState.[False]
        Me.GridEX1.TotalRowPosition = Janus.Windows.GridEX.TotalRowPosition.BottomOfTable
        Me.GridEX1.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 68)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.PanelEx2)
        Me.SplitContainer1.Panel1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.UcBI_AdvancedFiltering1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.UcBI_BasicFiltering1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Chart1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.GridEX1)
        Me.SplitContainer1.Panel2.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.SplitContainer1.Size = New System.Drawing.Size(784, 493)
        Me.SplitContainer1.SplitterDistance = 157
        Me.SplitContainer1.TabIndex = 39
        '
        'PanelEx2
        '
        Me.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx2.Controls.Add(Me.chkIsActive)
        Me.PanelEx2.Controls.Add(Me.txtRowName)
        Me.PanelEx2.Controls.Add(Me.LabelX1)
        Me.PanelEx2.Controls.Add(Me.PanelEx_dtColumns_Filter)
        Me.PanelEx2.Controls.Add(Me.PanelEx_Filter)
        Me.PanelEx2.Controls.Add(Me.PanelEx_dtColumns_Columns)
        Me.PanelEx2.Controls.Add(Me.PanelEx_Rows)
        Me.PanelEx2.Controls.Add(Me.PanelEx_dtColumns_Data)
        Me.PanelEx2.Controls.Add(Me.PanelEx_Data)
        Me.PanelEx2.Controls.Add(Me.PanelEx_dtColumns_Rows)
        Me.PanelEx2.Controls.Add(Me.PanelEx_Columns)
        Me.PanelEx2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx2.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx2.Name = "PanelEx2"
        Me.PanelEx2.Size = New System.Drawing.Size(780, 153)
        Me.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx2.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx2.Style.GradientAngle = 90
        Me.PanelEx2.TabIndex = 0
        '
        'chkIsActive
        '
        Me.chkIsActive.Checked = True
        Me.chkIsActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIsActive.CheckValue = "Y"
        Me.chkIsActive.Location = New System.Drawing.Point(3, 5)
        Me.chkIsActive.Name = "chkIsActive"
        Me.chkIsActive.Size = New System.Drawing.Size(52, 21)
        Me.chkIsActive.TabIndex = 45
        Me.chkIsActive.TabStop = False
        Me.chkIsActive.Text = "فعال"
        '
        'txtRowName
        '
        Me.txtRowName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRowName.Border.Class = "TextBoxBorder"
        Me.txtRowName.FocusHighlightEnabled = True
        Me.txtRowName.Location = New System.Drawing.Point(61, 5)
        Me.txtRowName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtRowName.Name = "txtRowName"
        Me.txtRowName.Size = New System.Drawing.Size(601, 21)
        Me.txtRowName.TabIndex = 44
        Me.txtRowName.TabStop = False
        '
        'LabelX1
        '
        Me.LabelX1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX1.Location = New System.Drawing.Point(693, 5)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(56, 21)
        Me.LabelX1.TabIndex = 38
        Me.LabelX1.Text = "نام گزارش"
        '
        'PanelEx_dtColumns_Filter
        '
        Me.PanelEx_dtColumns_Filter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_dtColumns_Filter.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_dtColumns_Filter.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_dtColumns_Filter.Controls.Add(Me.btnFilter_dtColumns_Filter)
        Me.PanelEx_dtColumns_Filter.Controls.Add(Me.cboFilter_dtColumns_Filter)
        Me.PanelEx_dtColumns_Filter.Controls.Add(Me.btnDelete_dtColumns_Filter)
        Me.PanelEx_dtColumns_Filter.Controls.Add(Me.cbo_dtColumns_Filter)
        Me.PanelEx_dtColumns_Filter.Location = New System.Drawing.Point(3, 29)
        Me.PanelEx_dtColumns_Filter.Name = "PanelEx_dtColumns_Filter"
        Me.PanelEx_dtColumns_Filter.Size = New System.Drawing.Size(667, 30)
        Me.PanelEx_dtColumns_Filter.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_dtColumns_Filter.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_dtColumns_Filter.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_dtColumns_Filter.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_dtColumns_Filter.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_dtColumns_Filter.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_dtColumns_Filter.Style.GradientAngle = 90
        Me.PanelEx_dtColumns_Filter.TabIndex = 37
        Me.PanelEx_dtColumns_Filter.Visible = False
        '
        'btnFilter_dtColumns_Filter
        '
        Me.btnFilter_dtColumns_Filter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnFilter_dtColumns_Filter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFilter_dtColumns_Filter.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnFilter_dtColumns_Filter.Image = My.Resources.Resources.funnel
        Me.btnFilter_dtColumns_Filter.Location = New System.Drawing.Point(206, 5)
        Me.btnFilter_dtColumns_Filter.Name = "btnFilter_dtColumns_Filter"
        Me.btnFilter_dtColumns_Filter.Size = New System.Drawing.Size(47, 21)
        Me.btnFilter_dtColumns_Filter.TabIndex = 39
        Me.btnFilter_dtColumns_Filter.TabStop = False
        Me.btnFilter_dtColumns_Filter.Text = "برو"
        Me.btnFilter_dtColumns_Filter.Tooltip = "اعمال فیلتر"
        '
        'cboFilter_dtColumns_Filter
        '
        Me.cboFilter_dtColumns_Filter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFilter_dtColumns_Filter.DisplayMember = "Text"
        Me.cboFilter_dtColumns_Filter.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboFilter_dtColumns_Filter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFilter_dtColumns_Filter.ItemHeight = 15
        Me.cboFilter_dtColumns_Filter.Items.AddRange(New Object() {Me.ComboItem10, Me.ComboItem11, Me.ComboItem12})
        Me.cboFilter_dtColumns_Filter.Location = New System.Drawing.Point(259, 5)
        Me.cboFilter_dtColumns_Filter.Name = "cboFilter_dtColumns_Filter"
        Me.cboFilter_dtColumns_Filter.Size = New System.Drawing.Size(107, 21)
        Me.cboFilter_dtColumns_Filter.TabIndex = 38
        '
        'ComboItem10
        '
        Me.ComboItem10.Image = My.Resources.Resources.scroll
        Me.ComboItem10.Text = "نمایش همه"
        Me.ComboItem10.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem11
        '
        Me.ComboItem11.Image = My.Resources.Resources.funnel
        Me.ComboItem11.Text = "فیلتر ساده"
        Me.ComboItem11.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem12
        '
        Me.ComboItem12.Image = My.Resources.Resources.find
        Me.ComboItem12.Text = "فیلتر پیشرفته"
        Me.ComboItem12.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'btnDelete_dtColumns_Filter
        '
        Me.btnDelete_dtColumns_Filter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnDelete_dtColumns_Filter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete_dtColumns_Filter.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnDelete_dtColumns_Filter.Image = My.Resources.Resources.delete2
        Me.btnDelete_dtColumns_Filter.Location = New System.Drawing.Point(372, 5)
        Me.btnDelete_dtColumns_Filter.Name = "btnDelete_dtColumns_Filter"
        Me.btnDelete_dtColumns_Filter.Size = New System.Drawing.Size(26, 21)
        Me.btnDelete_dtColumns_Filter.TabIndex = 35
        Me.btnDelete_dtColumns_Filter.TabStop = False
        Me.btnDelete_dtColumns_Filter.Tooltip = "حذف فیلد"
        '
        'cbo_dtColumns_Filter
        '
        Me.cbo_dtColumns_Filter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbo_dtColumns_Filter.DisplayMember = "Text"
        Me.cbo_dtColumns_Filter.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbo_dtColumns_Filter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbo_dtColumns_Filter.ItemHeight = 15
        Me.cbo_dtColumns_Filter.Location = New System.Drawing.Point(402, 5)
        Me.cbo_dtColumns_Filter.Name = "cbo_dtColumns_Filter"
        Me.cbo_dtColumns_Filter.Size = New System.Drawing.Size(257, 21)
        Me.cbo_dtColumns_Filter.TabIndex = 0
        '
        'PanelEx_Filter
        '
        Me.PanelEx_Filter.AllowDrop = True
        Me.PanelEx_Filter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_Filter.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_Filter.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_Filter.Location = New System.Drawing.Point(672, 29)
        Me.PanelEx_Filter.Name = "PanelEx_Filter"
        Me.PanelEx_Filter.Size = New System.Drawing.Size(105, 30)
        Me.PanelEx_Filter.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_Filter.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_Filter.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_Filter.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_Filter.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_Filter.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_Filter.Style.GradientAngle = 90
        Me.PanelEx_Filter.TabIndex = 33
        Me.PanelEx_Filter.Text = "فیلدهای فیلتر"
        '
        'PanelEx_dtColumns_Columns
        '
        Me.PanelEx_dtColumns_Columns.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_dtColumns_Columns.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_dtColumns_Columns.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_dtColumns_Columns.Controls.Add(Me.btnFilter_dtColumns_Columns)
        Me.PanelEx_dtColumns_Columns.Controls.Add(Me.cboFilter_dtColumns_Columns)
        Me.PanelEx_dtColumns_Columns.Controls.Add(Me.btnDelete_dtColumns_Columns)
        Me.PanelEx_dtColumns_Columns.Controls.Add(Me.cbo_dtColumns_Columns)
        Me.PanelEx_dtColumns_Columns.Location = New System.Drawing.Point(3, 62)
        Me.PanelEx_dtColumns_Columns.Name = "PanelEx_dtColumns_Columns"
        Me.PanelEx_dtColumns_Columns.Size = New System.Drawing.Size(667, 30)
        Me.PanelEx_dtColumns_Columns.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_dtColumns_Columns.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_dtColumns_Columns.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_dtColumns_Columns.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_dtColumns_Columns.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_dtColumns_Columns.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_dtColumns_Columns.Style.GradientAngle = 90
        Me.PanelEx_dtColumns_Columns.TabIndex = 36
        Me.PanelEx_dtColumns_Columns.Visible = False
        '
        'btnFilter_dtColumns_Columns
        '
        Me.btnFilter_dtColumns_Columns.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnFilter_dtColumns_Columns.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFilter_dtColumns_Columns.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnFilter_dtColumns_Columns.Image = My.Resources.Resources.funnel
        Me.btnFilter_dtColumns_Columns.Location = New System.Drawing.Point(206, 5)
        Me.btnFilter_dtColumns_Columns.Name = "btnFilter_dtColumns_Columns"
        Me.btnFilter_dtColumns_Columns.Size = New System.Drawing.Size(47, 21)
        Me.btnFilter_dtColumns_Columns.TabIndex = 39
        Me.btnFilter_dtColumns_Columns.TabStop = False
        Me.btnFilter_dtColumns_Columns.Text = "برو"
        Me.btnFilter_dtColumns_Columns.Tooltip = "اعمال فیلتر"
        '
        'cboFilter_dtColumns_Columns
        '
        Me.cboFilter_dtColumns_Columns.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFilter_dtColumns_Columns.DisplayMember = "Text"
        Me.cboFilter_dtColumns_Columns.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboFilter_dtColumns_Columns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFilter_dtColumns_Columns.ItemHeight = 15
        Me.cboFilter_dtColumns_Columns.Items.AddRange(New Object() {Me.ComboItem4, Me.ComboItem5, Me.ComboItem6})
        Me.cboFilter_dtColumns_Columns.Location = New System.Drawing.Point(259, 5)
        Me.cboFilter_dtColumns_Columns.Name = "cboFilter_dtColumns_Columns"
        Me.cboFilter_dtColumns_Columns.Size = New System.Drawing.Size(107, 21)
        Me.cboFilter_dtColumns_Columns.TabIndex = 38
        '
        'ComboItem4
        '
        Me.ComboItem4.Image = My.Resources.Resources.scroll
        Me.ComboItem4.Text = "نمایش همه"
        Me.ComboItem4.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem5
        '
        Me.ComboItem5.Image = My.Resources.Resources.funnel
        Me.ComboItem5.Text = "فیلتر ساده"
        Me.ComboItem5.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem6
        '
        Me.ComboItem6.Image = My.Resources.Resources.find
        Me.ComboItem6.Text = "فیلتر پیشرفته"
        Me.ComboItem6.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'btnDelete_dtColumns_Columns
        '
        Me.btnDelete_dtColumns_Columns.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnDelete_dtColumns_Columns.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete_dtColumns_Columns.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnDelete_dtColumns_Columns.Image = My.Resources.Resources.delete2
        Me.btnDelete_dtColumns_Columns.Location = New System.Drawing.Point(372, 5)
        Me.btnDelete_dtColumns_Columns.Name = "btnDelete_dtColumns_Columns"
        Me.btnDelete_dtColumns_Columns.Size = New System.Drawing.Size(26, 21)
        Me.btnDelete_dtColumns_Columns.TabIndex = 35
        Me.btnDelete_dtColumns_Columns.TabStop = False
        Me.btnDelete_dtColumns_Columns.Tooltip = "حذف فیلد"
        '
        'cbo_dtColumns_Columns
        '
        Me.cbo_dtColumns_Columns.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbo_dtColumns_Columns.DisplayMember = "Text"
        Me.cbo_dtColumns_Columns.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbo_dtColumns_Columns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbo_dtColumns_Columns.ItemHeight = 15
        Me.cbo_dtColumns_Columns.Location = New System.Drawing.Point(402, 5)
        Me.cbo_dtColumns_Columns.Name = "cbo_dtColumns_Columns"
        Me.cbo_dtColumns_Columns.Size = New System.Drawing.Size(257, 21)
        Me.cbo_dtColumns_Columns.TabIndex = 0
        '
        'PanelEx_Rows
        '
        Me.PanelEx_Rows.AllowDrop = True
        Me.PanelEx_Rows.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_Rows.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_Rows.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_Rows.Location = New System.Drawing.Point(672, 125)
        Me.PanelEx_Rows.Name = "PanelEx_Rows"
        Me.PanelEx_Rows.Size = New System.Drawing.Size(105, 30)
        Me.PanelEx_Rows.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_Rows.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_Rows.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_Rows.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_Rows.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_Rows.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_Rows.Style.GradientAngle = 90
        Me.PanelEx_Rows.TabIndex = 30
        Me.PanelEx_Rows.Text = "فیلدهای سطر"
        '
        'PanelEx_dtColumns_Data
        '
        Me.PanelEx_dtColumns_Data.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_dtColumns_Data.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_dtColumns_Data.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_dtColumns_Data.Controls.Add(Me.btnSaveAggregateFunction)
        Me.PanelEx_dtColumns_Data.Controls.Add(Me.cboAggregateFunction)
        Me.PanelEx_dtColumns_Data.Controls.Add(Me.btnFilter_dtColumns_Data)
        Me.PanelEx_dtColumns_Data.Controls.Add(Me.cboFilter_dtColumns_Data)
        Me.PanelEx_dtColumns_Data.Controls.Add(Me.btnDelete_dtColumns_Data)
        Me.PanelEx_dtColumns_Data.Controls.Add(Me.cbo_dtColumns_Data)
        Me.PanelEx_dtColumns_Data.Location = New System.Drawing.Point(3, 93)
        Me.PanelEx_dtColumns_Data.Name = "PanelEx_dtColumns_Data"
        Me.PanelEx_dtColumns_Data.Size = New System.Drawing.Size(667, 30)
        Me.PanelEx_dtColumns_Data.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_dtColumns_Data.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_dtColumns_Data.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_dtColumns_Data.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_dtColumns_Data.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_dtColumns_Data.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_dtColumns_Data.Style.GradientAngle = 90
        Me.PanelEx_dtColumns_Data.TabIndex = 35
        Me.PanelEx_dtColumns_Data.Visible = False
        '
        'btnSaveAggregateFunction
        '
        Me.btnSaveAggregateFunction.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSaveAggregateFunction.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveAggregateFunction.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnSaveAggregateFunction.Image = My.Resources.Resources.check21
        Me.btnSaveAggregateFunction.Location = New System.Drawing.Point(7, 5)
        Me.btnSaveAggregateFunction.Name = "btnSaveAggregateFunction"
        Me.btnSaveAggregateFunction.Size = New System.Drawing.Size(58, 21)
        Me.btnSaveAggregateFunction.TabIndex = 43
        Me.btnSaveAggregateFunction.TabStop = False
        Me.btnSaveAggregateFunction.Text = "تایید"
        Me.btnSaveAggregateFunction.Tooltip = "تایید عملیات محاسباتی"
        '
        'cboAggregateFunction
        '
        Me.cboAggregateFunction.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboAggregateFunction.DisplayMember = "Text"
        Me.cboAggregateFunction.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboAggregateFunction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAggregateFunction.ItemHeight = 15
        Me.cboAggregateFunction.Items.AddRange(New Object() {Me.ComboItem16, Me.ComboItem18, Me.ComboItem17, Me.ComboItem19, Me.ComboItem20})
        Me.cboAggregateFunction.Location = New System.Drawing.Point(71, 5)
        Me.cboAggregateFunction.Name = "cboAggregateFunction"
        Me.cboAggregateFunction.Size = New System.Drawing.Size(129, 21)
        Me.cboAggregateFunction.TabIndex = 42
        '
        'ComboItem16
        '
        Me.ComboItem16.Text = "نمایش جمع"
        '
        'ComboItem18
        '
        Me.ComboItem18.Text = "نمایش تعداد"
        '
        'ComboItem17
        '
        Me.ComboItem17.Text = "نمایش میانگین"
        '
        'ComboItem19
        '
        Me.ComboItem19.Text = "نمایش بزرگترین مقدار"
        '
        'ComboItem20
        '
        Me.ComboItem20.Text = "نمایش کوچکترین مقدار"
        '
        'btnFilter_dtColumns_Data
        '
        Me.btnFilter_dtColumns_Data.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnFilter_dtColumns_Data.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFilter_dtColumns_Data.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnFilter_dtColumns_Data.Image = My.Resources.Resources.funnel
        Me.btnFilter_dtColumns_Data.Location = New System.Drawing.Point(206, 5)
        Me.btnFilter_dtColumns_Data.Name = "btnFilter_dtColumns_Data"
        Me.btnFilter_dtColumns_Data.Size = New System.Drawing.Size(47, 21)
        Me.btnFilter_dtColumns_Data.TabIndex = 41
        Me.btnFilter_dtColumns_Data.TabStop = False
        Me.btnFilter_dtColumns_Data.Text = "برو"
        Me.btnFilter_dtColumns_Data.Tooltip = "اعمال فیلتر"
        '
        'cboFilter_dtColumns_Data
        '
        Me.cboFilter_dtColumns_Data.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFilter_dtColumns_Data.DisplayMember = "Text"
        Me.cboFilter_dtColumns_Data.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboFilter_dtColumns_Data.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFilter_dtColumns_Data.ItemHeight = 15
        Me.cboFilter_dtColumns_Data.Items.AddRange(New Object() {Me.ComboItem7, Me.ComboItem8, Me.ComboItem9})
        Me.cboFilter_dtColumns_Data.Location = New System.Drawing.Point(259, 5)
        Me.cboFilter_dtColumns_Data.Name = "cboFilter_dtColumns_Data"
        Me.cboFilter_dtColumns_Data.Size = New System.Drawing.Size(107, 21)
        Me.cboFilter_dtColumns_Data.TabIndex = 40
        '
        'ComboItem7
        '
        Me.ComboItem7.Image = My.Resources.Resources.scroll
        Me.ComboItem7.Text = "نمایش همه"
        Me.ComboItem7.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem8
        '
        Me.ComboItem8.Image = My.Resources.Resources.funnel
        Me.ComboItem8.Text = "فیلتر ساده"
        Me.ComboItem8.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem9
        '
        Me.ComboItem9.Image = My.Resources.Resources.find
        Me.ComboItem9.Text = "فیلتر پیشرفته"
        Me.ComboItem9.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'btnDelete_dtColumns_Data
        '
        Me.btnDelete_dtColumns_Data.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnDelete_dtColumns_Data.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete_dtColumns_Data.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnDelete_dtColumns_Data.Image = My.Resources.Resources.delete2
        Me.btnDelete_dtColumns_Data.Location = New System.Drawing.Point(372, 5)
        Me.btnDelete_dtColumns_Data.Name = "btnDelete_dtColumns_Data"
        Me.btnDelete_dtColumns_Data.Size = New System.Drawing.Size(26, 21)
        Me.btnDelete_dtColumns_Data.TabIndex = 35
        Me.btnDelete_dtColumns_Data.TabStop = False
        Me.btnDelete_dtColumns_Data.Tooltip = "حذف فیلد"
        '
        'cbo_dtColumns_Data
        '
        Me.cbo_dtColumns_Data.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbo_dtColumns_Data.DisplayMember = "Text"
        Me.cbo_dtColumns_Data.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbo_dtColumns_Data.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbo_dtColumns_Data.ItemHeight = 15
        Me.cbo_dtColumns_Data.Location = New System.Drawing.Point(402, 5)
        Me.cbo_dtColumns_Data.Name = "cbo_dtColumns_Data"
        Me.cbo_dtColumns_Data.Size = New System.Drawing.Size(257, 21)
        Me.cbo_dtColumns_Data.TabIndex = 0
        '
        'PanelEx_Data
        '
        Me.PanelEx_Data.AllowDrop = True
        Me.PanelEx_Data.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_Data.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_Data.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_Data.Location = New System.Drawing.Point(672, 93)
        Me.PanelEx_Data.Name = "PanelEx_Data"
        Me.PanelEx_Data.Size = New System.Drawing.Size(105, 30)
        Me.PanelEx_Data.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_Data.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_Data.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_Data.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_Data.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_Data.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_Data.Style.GradientAngle = 90
        Me.PanelEx_Data.TabIndex = 31
        Me.PanelEx_Data.Text = "فیلدهای داده"
        '
        'PanelEx_dtColumns_Rows
        '
        Me.PanelEx_dtColumns_Rows.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_dtColumns_Rows.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_dtColumns_Rows.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_dtColumns_Rows.Controls.Add(Me.btnFilter_dtColumns_Rows)
        Me.PanelEx_dtColumns_Rows.Controls.Add(Me.cboFilter_dtColumns_Rows)
        Me.PanelEx_dtColumns_Rows.Controls.Add(Me.btnDelete_dtColumns_Rows)
        Me.PanelEx_dtColumns_Rows.Controls.Add(Me.cbo_dtColumns_Rows)
        Me.PanelEx_dtColumns_Rows.Location = New System.Drawing.Point(3, 125)
        Me.PanelEx_dtColumns_Rows.Name = "PanelEx_dtColumns_Rows"
        Me.PanelEx_dtColumns_Rows.Size = New System.Drawing.Size(667, 30)
        Me.PanelEx_dtColumns_Rows.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_dtColumns_Rows.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_dtColumns_Rows.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_dtColumns_Rows.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_dtColumns_Rows.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_dtColumns_Rows.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_dtColumns_Rows.Style.GradientAngle = 90
        Me.PanelEx_dtColumns_Rows.TabIndex = 34
        Me.PanelEx_dtColumns_Rows.Visible = False
        '
        'btnFilter_dtColumns_Rows
        '
        Me.btnFilter_dtColumns_Rows.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnFilter_dtColumns_Rows.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFilter_dtColumns_Rows.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnFilter_dtColumns_Rows.Image = My.Resources.Resources.funnel
        Me.btnFilter_dtColumns_Rows.Location = New System.Drawing.Point(206, 5)
        Me.btnFilter_dtColumns_Rows.Name = "btnFilter_dtColumns_Rows"
        Me.btnFilter_dtColumns_Rows.Size = New System.Drawing.Size(47, 21)
        Me.btnFilter_dtColumns_Rows.TabIndex = 37
        Me.btnFilter_dtColumns_Rows.TabStop = False
        Me.btnFilter_dtColumns_Rows.Text = "برو"
        Me.btnFilter_dtColumns_Rows.Tooltip = "اعمال فیلتر"
        '
        'cboFilter_dtColumns_Rows
        '
        Me.cboFilter_dtColumns_Rows.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFilter_dtColumns_Rows.DisplayMember = "Text"
        Me.cboFilter_dtColumns_Rows.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboFilter_dtColumns_Rows.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFilter_dtColumns_Rows.ItemHeight = 15
        Me.cboFilter_dtColumns_Rows.Items.AddRange(New Object() {Me.ComboItem3, Me.ComboItem1, Me.ComboItem2})
        Me.cboFilter_dtColumns_Rows.Location = New System.Drawing.Point(259, 5)
        Me.cboFilter_dtColumns_Rows.Name = "cboFilter_dtColumns_Rows"
        Me.cboFilter_dtColumns_Rows.Size = New System.Drawing.Size(107, 21)
        Me.cboFilter_dtColumns_Rows.TabIndex = 36
        '
        'ComboItem3
        '
        Me.ComboItem3.Image = My.Resources.Resources.scroll
        Me.ComboItem3.Text = "نمایش همه"
        Me.ComboItem3.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem1
        '
        Me.ComboItem1.Image = My.Resources.Resources.funnel
        Me.ComboItem1.Text = "فیلتر ساده"
        Me.ComboItem1.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboItem2
        '
        Me.ComboItem2.Image = My.Resources.Resources.find
        Me.ComboItem2.Text = "فیلتر پیشرفته"
        Me.ComboItem2.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'btnDelete_dtColumns_Rows
        '
        Me.btnDelete_dtColumns_Rows.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnDelete_dtColumns_Rows.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete_dtColumns_Rows.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnDelete_dtColumns_Rows.Image = My.Resources.Resources.delete2
        Me.btnDelete_dtColumns_Rows.Location = New System.Drawing.Point(372, 5)
        Me.btnDelete_dtColumns_Rows.Name = "btnDelete_dtColumns_Rows"
        Me.btnDelete_dtColumns_Rows.Size = New System.Drawing.Size(26, 21)
        Me.btnDelete_dtColumns_Rows.TabIndex = 35
        Me.btnDelete_dtColumns_Rows.TabStop = False
        Me.btnDelete_dtColumns_Rows.Tooltip = "حذف فیلد"
        '
        'cbo_dtColumns_Rows
        '
        Me.cbo_dtColumns_Rows.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbo_dtColumns_Rows.DisplayMember = "Text"
        Me.cbo_dtColumns_Rows.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbo_dtColumns_Rows.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbo_dtColumns_Rows.ItemHeight = 15
        Me.cbo_dtColumns_Rows.Location = New System.Drawing.Point(402, 5)
        Me.cbo_dtColumns_Rows.Name = "cbo_dtColumns_Rows"
        Me.cbo_dtColumns_Rows.Size = New System.Drawing.Size(257, 21)
        Me.cbo_dtColumns_Rows.TabIndex = 0
        '
        'PanelEx_Columns
        '
        Me.PanelEx_Columns.AllowDrop = True
        Me.PanelEx_Columns.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelEx_Columns.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx_Columns.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx_Columns.Location = New System.Drawing.Point(672, 61)
        Me.PanelEx_Columns.Name = "PanelEx_Columns"
        Me.PanelEx_Columns.Size = New System.Drawing.Size(105, 30)
        Me.PanelEx_Columns.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx_Columns.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx_Columns.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx_Columns.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx_Columns.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx_Columns.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx_Columns.Style.GradientAngle = 90
        Me.PanelEx_Columns.TabIndex = 32
        Me.PanelEx_Columns.Text = "فیلدهای ستون"
        '
        'UcBI_AdvancedFiltering1
        '
        Me.UcBI_AdvancedFiltering1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcBI_AdvancedFiltering1.FilterFieldName = ""
        Me.UcBI_AdvancedFiltering1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.UcBI_AdvancedFiltering1.Location = New System.Drawing.Point(127, 175)
        Me.UcBI_AdvancedFiltering1.Name = "UcBI_AdvancedFiltering1"
        Me.UcBI_AdvancedFiltering1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.UcBI_AdvancedFiltering1.Size = New System.Drawing.Size(360, 123)
        Me.UcBI_AdvancedFiltering1.TabIndex = 40
        Me.UcBI_AdvancedFiltering1.Visible = False
        '
        'UcBI_BasicFiltering1
        '
        Me.UcBI_BasicFiltering1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcBI_BasicFiltering1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.UcBI_BasicFiltering1.Location = New System.Drawing.Point(493, 46)
        Me.UcBI_BasicFiltering1.Name = "UcBI_BasicFiltering1"
        Me.UcBI_BasicFiltering1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.UcBI_BasicFiltering1.Size = New System.Drawing.Size(277, 267)
        Me.UcBI_BasicFiltering1.TabIndex = 39
        Me.UcBI_BasicFiltering1.Visible = False
        '
        'Chart1
        '
        Me.Chart1.AlwaysRecreateHotregions = True
        Me.Chart1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Chart1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Chart1.BackGradientEndColor = System.Drawing.Color.White
        Me.Chart1.BackGradientType = Dundas.Charting.WinControl.GradientType.DiagonalLeft
        Me.Chart1.BorderLineColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(59, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.Chart1.BorderLineStyle = Dundas.Charting.WinControl.ChartDashStyle.Solid
        Me.Chart1.BorderSkin.FrameBackColor = System.Drawing.Color.CornflowerBlue
        Me.Chart1.BorderSkin.FrameBackGradientEndColor = System.Drawing.Color.CornflowerBlue
        Me.Chart1.BorderSkin.PageColor = System.Drawing.SystemColors.Control
        Me.Chart1.BorderSkin.SkinStyle = Dundas.Charting.WinControl.BorderSkinStyle.Emboss
        ChartArea1.AxisX.MajorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.AxisX.MinorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.AxisX2.MajorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.AxisX2.MinorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.AxisY.MajorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.AxisY.MinorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.AxisY2.MajorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.AxisY2.MinorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea1.BackColor = System.Drawing.Color.White
        ChartArea1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(59, Byte), Integer), CType(CType(105, Byte), Integer))
        ChartArea1.BorderStyle = Dundas.Charting.WinControl.ChartDashStyle.Solid
        ChartArea1.Name = "Default"
        ChartArea1.ShadowOffset = 2
        Me.Chart1.ChartAreas.Add(ChartArea1)
        Legend1.BackColor = System.Drawing.Color.White
        Legend1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(59, Byte), Integer), CType(CType(105, Byte), Integer))
        Legend1.Enabled = False
        Legend1.Name = "Default"
        Legend1.ShadowOffset = 2
        Me.Chart1.Legends.Add(Legend1)
        Me.Chart1.Location = New System.Drawing.Point(30, 69)
        Me.Chart1.Name = "Chart1"
        Me.Chart1.Palette = Dundas.Charting.WinControl.ChartColorPalette.Random
        Series1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(59, Byte), Integer), CType(CType(105, Byte), Integer))
        Series1.Name = "Series1"
        Series1.PaletteCustomColors = New System.Drawing.Color(-1) {}
        Series1.ShadowOffset = 2
        Me.Chart1.Series.Add(Series1)
        Me.Chart1.Size = New System.Drawing.Size(323, 188)
        Me.Chart1.TabIndex = 38
        Me.Chart1.Text = "Chart1"
        Me.Chart1.UI.Toolbar.BorderColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(59, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.Chart1.UI.Toolbar.BorderSkin.PageColor = System.Drawing.Color.Transparent
        Me.Chart1.UI.Toolbar.BorderSkin.SkinStyle = Dundas.Charting.WinControl.BorderSkinStyle.Emboss
        Me.Chart1.UI.Toolbar.Enabled = True
        Me.Chart1.Visible = False
        '
        'FrmBI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 562)
        Me.Controls.Add(Me.PanelEx1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "FrmBI"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Text = "هوش تجاری آسا"
        Me.PanelEx1.ResumeLayout(False)
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridEX1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.PanelEx2.ResumeLayout(False)
        Me.PanelEx_dtColumns_Filter.ResumeLayout(False)
        Me.PanelEx_dtColumns_Columns.ResumeLayout(False)
        Me.PanelEx_dtColumns_Data.ResumeLayout(False)
        Me.PanelEx_dtColumns_Rows.ResumeLayout(False)
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
