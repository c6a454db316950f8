<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucBI_AdvancedFiltering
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.txtFilterValue_2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblFilterValue_2 = New DevComponents.DotNetBar.LabelX()
        Me.txtFilterValue_1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblFilterValue_1 = New DevComponents.DotNetBar.LabelX()
        Me.cboConditionType = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem_Contain = New DevComponents.Editors.ComboItem()
        Me.ComboItem_StartWith = New DevComponents.Editors.ComboItem()
        Me.ComboItem_Equel = New DevComponents.Editors.ComboItem()
        Me.ComboItem_NotEquel = New DevComponents.Editors.ComboItem()
        Me.ComboItem_Between = New DevComponents.Editors.ComboItem()
        Me.ComboItem_GreaterThan = New DevComponents.Editors.ComboItem()
        Me.ComboItem_LessThan = New DevComponents.Editors.ComboItem()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.lblFieldName = New DevComponents.DotNetBar.LabelX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.btnExit = New DevComponents.DotNetBar.ButtonX()
        Me.btnOK = New DevComponents.DotNetBar.ButtonX()
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.txtFilterValue_2)
        Me.PanelEx1.Controls.Add(Me.lblFilterValue_2)
        Me.PanelEx1.Controls.Add(Me.txtFilterValue_1)
        Me.PanelEx1.Controls.Add(Me.lblFilterValue_1)
        Me.PanelEx1.Controls.Add(Me.cboConditionType)
        Me.PanelEx1.Controls.Add(Me.LabelX2)
        Me.PanelEx1.Controls.Add(Me.lblFieldName)
        Me.PanelEx1.Controls.Add(Me.LabelX1)
        Me.PanelEx1.Controls.Add(Me.btnExit)
        Me.PanelEx1.Controls.Add(Me.btnOK)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(360, 177)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 0
        '
        'txtFilterValue_2
        '
        Me.txtFilterValue_2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtFilterValue_2.Border.Class = "TextBoxBorder"
        Me.txtFilterValue_2.FocusHighlightEnabled = True
        Me.txtFilterValue_2.Location = New System.Drawing.Point(13, 105)
        Me.txtFilterValue_2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtFilterValue_2.Name = "txtFilterValue_2"
        Me.txtFilterValue_2.Size = New System.Drawing.Size(256, 21)
        Me.txtFilterValue_2.TabIndex = 45
        Me.txtFilterValue_2.Visible = False
        '
        'lblFilterValue_2
        '
        Me.lblFilterValue_2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilterValue_2.Location = New System.Drawing.Point(275, 105)
        Me.lblFilterValue_2.Name = "lblFilterValue_2"
        Me.lblFilterValue_2.Size = New System.Drawing.Size(82, 21)
        Me.lblFilterValue_2.TabIndex = 44
        Me.lblFilterValue_2.Text = "عبارت جستجو : "
        Me.lblFilterValue_2.Visible = False
        '
        'txtFilterValue_1
        '
        Me.txtFilterValue_1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtFilterValue_1.Border.Class = "TextBoxBorder"
        Me.txtFilterValue_1.FocusHighlightEnabled = True
        Me.txtFilterValue_1.Location = New System.Drawing.Point(13, 76)
        Me.txtFilterValue_1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtFilterValue_1.Name = "txtFilterValue_1"
        Me.txtFilterValue_1.Size = New System.Drawing.Size(256, 21)
        Me.txtFilterValue_1.TabIndex = 43
        '
        'lblFilterValue_1
        '
        Me.lblFilterValue_1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilterValue_1.Location = New System.Drawing.Point(275, 76)
        Me.lblFilterValue_1.Name = "lblFilterValue_1"
        Me.lblFilterValue_1.Size = New System.Drawing.Size(82, 21)
        Me.lblFilterValue_1.TabIndex = 42
        Me.lblFilterValue_1.Text = "عبارت جستجو : "
        '
        'cboConditionType
        '
        Me.cboConditionType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboConditionType.DisplayMember = "Text"
        Me.cboConditionType.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboConditionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboConditionType.ItemHeight = 15
        Me.cboConditionType.Items.AddRange(New Object() {Me.ComboItem_Contain, Me.ComboItem_StartWith, Me.ComboItem_Equel, Me.ComboItem_NotEquel, Me.ComboItem_Between, Me.ComboItem_GreaterThan, Me.ComboItem_LessThan})
        Me.cboConditionType.Location = New System.Drawing.Point(117, 48)
        Me.cboConditionType.Name = "cboConditionType"
        Me.cboConditionType.Size = New System.Drawing.Size(152, 21)
        Me.cboConditionType.TabIndex = 41
        '
        'ComboItem_Contain
        '
        Me.ComboItem_Contain.Text = "شامل"
        '
        'ComboItem_StartWith
        '
        Me.ComboItem_StartWith.Text = "شباهت از ابتدا"
        '
        'ComboItem_Equel
        '
        Me.ComboItem_Equel.Text = "برابر"
        '
        'ComboItem_NotEquel
        '
        Me.ComboItem_NotEquel.Text = "مخالف"
        '
        'ComboItem_Between
        '
        Me.ComboItem_Between.Text = "بین"
        '
        'ComboItem_GreaterThan
        '
        Me.ComboItem_GreaterThan.Text = "بزرگتر از"
        '
        'ComboItem_LessThan
        '
        Me.ComboItem_LessThan.Text = "کوچکتر از"
        '
        'LabelX2
        '
        Me.LabelX2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX2.Location = New System.Drawing.Point(275, 48)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(82, 21)
        Me.LabelX2.TabIndex = 40
        Me.LabelX2.Text = "شرط جستجو : "
        '
        'lblFieldName
        '
        Me.lblFieldName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFieldName.Location = New System.Drawing.Point(13, 3)
        Me.lblFieldName.Name = "lblFieldName"
        Me.lblFieldName.Size = New System.Drawing.Size(256, 23)
        Me.lblFieldName.TabIndex = 39
        Me.lblFieldName.Text = "."
        '
        'LabelX1
        '
        Me.LabelX1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelX1.Location = New System.Drawing.Point(275, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(82, 23)
        Me.LabelX1.TabIndex = 38
        Me.LabelX1.Text = "نام فیلد : "
        '
        'btnExit
        '
        Me.btnExit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnExit.Image = My.Resources.Resources.arrow_left_blue
        Me.btnExit.Location = New System.Drawing.Point(71, 133)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(96, 21)
        Me.btnExit.TabIndex = 37
        Me.btnExit.TabStop = False
        Me.btnExit.Text = "انصراف"
        '
        'btnOK
        '
        Me.btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnOK.Image = My.Resources.Resources.check2
        Me.btnOK.Location = New System.Drawing.Point(173, 133)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 21)
        Me.btnOK.TabIndex = 36
        Me.btnOK.TabStop = False
        Me.btnOK.Text = "تایید"
        '
        'ucBI_AdvancedFiltering
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PanelEx1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.Name = "ucBI_AdvancedFiltering"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Size = New System.Drawing.Size(360, 177)
        Me.PanelEx1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents btnOK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnExit As DevComponents.DotNetBar.ButtonX
    Friend WithEvents lblFilterValue_1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents cboConditionType As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblFieldName As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtFilterValue_2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents lblFilterValue_2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtFilterValue_1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents ComboItem_Contain As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem_StartWith As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem_Equel As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem_NotEquel As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem_Between As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem_GreaterThan As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem_LessThan As DevComponents.Editors.ComboItem

End Class
