<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucGridToolBar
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
        Me.components = New System.ComponentModel.Container
        Me.ToolBar = New DevComponents.DotNetBar.Bar
        Me.btnNew = New DevComponents.DotNetBar.ButtonItem
        Me.btnEdit = New DevComponents.DotNetBar.ButtonItem
        Me.btnDelete = New DevComponents.DotNetBar.ButtonItem
        Me.btnView = New DevComponents.DotNetBar.ButtonItem
        Me.btnSearch = New DevComponents.DotNetBar.ButtonItem
        Me.btnGridSettings = New DevComponents.DotNetBar.ButtonItem
        Me.btnSaveXls = New DevComponents.DotNetBar.ButtonItem
        Me.btnPrintGrid = New DevComponents.DotNetBar.ButtonItem
        Me.btnFastReports = New DevComponents.DotNetBar.ButtonItem
        Me.btnChart = New DevComponents.DotNetBar.ButtonItem
        Me.btnExit = New DevComponents.DotNetBar.ButtonItem
        Me.PrintDocumentGrid = New System.Drawing.Printing.PrintDocument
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
        Me.ToolBar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolBar.DockSide = DevComponents.DotNetBar.eDockSide.Document
        Me.ToolBar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.ToolBar.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnNew, Me.btnEdit, Me.btnDelete, Me.btnView, Me.btnSearch, Me.btnGridSettings, Me.btnSaveXls, Me.btnPrintGrid, Me.btnFastReports, Me.btnChart, Me.btnExit})
        Me.ToolBar.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar.Name = "ToolBar"
        Me.ToolBar.Size = New System.Drawing.Size(784, 33)
        Me.ToolBar.Stretch = True
        Me.ToolBar.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.ToolBar.TabIndex = 0
        Me.ToolBar.TabStop = False
        '
        'btnNew
        '
        Me.btnNew.Image = My.Resources.Resources.Add_241
        Me.btnNew.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnNew.ImagePaddingHorizontal = 8
        Me.btnNew.Name = "btnNew"
        '
        'btnEdit
        '
        Me.btnEdit.Image = My.Resources.Resources.Edit_24
        Me.btnEdit.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnEdit.ImagePaddingHorizontal = 8
        Me.btnEdit.Name = "btnEdit"
        '
        'btnDelete
        '
        Me.btnDelete.Image = My.Resources.Resources.Delete_24
        Me.btnDelete.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnDelete.ImagePaddingHorizontal = 8
        Me.btnDelete.Name = "btnDelete"
        '
        'btnView
        '
        Me.btnView.Image = My.Resources.Resources.ChortkehSkin_btnViewImage
        Me.btnView.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnView.ImagePaddingHorizontal = 8
        Me.btnView.Name = "btnView"
        '
        'btnSearch
        '
        Me.btnSearch.Image = My.Resources.Resources.check2
        Me.btnSearch.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnSearch.ImagePaddingHorizontal = 8
        Me.btnSearch.Name = "btnSearch"
        '
        'btnGridSettings
        '
        Me.btnGridSettings.Image = My.Resources.Resources.ChortkehSkin_btnGridSettingImage
        Me.btnGridSettings.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnGridSettings.ImagePaddingHorizontal = 8
        Me.btnGridSettings.Name = "btnGridSettings"
        '
        'btnSaveXls
        '
        Me.btnSaveXls.Image = My.Resources.Resources.download
        Me.btnSaveXls.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnSaveXls.ImagePaddingHorizontal = 8
        Me.btnSaveXls.Name = "btnSaveXls"
        '
        'btnPrintGrid
        '
        Me.btnPrintGrid.Image = My.Resources.Resources.printer2
        Me.btnPrintGrid.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnPrintGrid.ImagePaddingHorizontal = 8
        Me.btnPrintGrid.Name = "btnPrintGrid"
        '
        'btnFastReports
        '
        Me.btnFastReports.Image = My.Resources.Resources.Documents_Check_24
        Me.btnFastReports.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnFastReports.ImagePaddingHorizontal = 8
        Me.btnFastReports.Name = "btnFastReports"
        '
        'btnChart
        '
        Me.btnChart.Image = My.Resources.Resources.earth_preferences
        Me.btnChart.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnChart.ImagePaddingHorizontal = 8
        Me.btnChart.Name = "btnChart"
        '
        'btnExit
        '
        Me.btnExit.Image = My.Resources.Resources.Exit__24
        Me.btnExit.ImageListSizeSelection = CType(-1, DevComponents.DotNetBar.eButtonImageListSelection)
        Me.btnExit.ImagePaddingHorizontal = 8
        Me.btnExit.Name = "btnExit"
        '
        'PrintDocumentGrid
        '
        Me.PrintDocumentGrid.DocumentName = "Grid"
        '
        'ucGridToolBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ToolBar)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Name = "ucGridToolBar"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Size = New System.Drawing.Size(784, 33)
        CType(Me.ToolBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolBar As DevComponents.DotNetBar.Bar
    Friend WithEvents btnNew As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnEdit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnDelete As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnView As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnSearch As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnGridSettings As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnSaveXls As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrintGrid As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnFastReports As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnChart As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnExit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents PrintDocumentGrid As System.Drawing.Printing.PrintDocument

End Class
