' Stands in for DevComponents DotNetBar: the items of a Bar (BaseItem, ButtonItem, ProgressBarItem, MdiWindowListItem, DockContainerItem).

Imports System.ComponentModel

Namespace DevComponents.DotNetBar

#Region " SubItemsCollection "
    ''' <summary>The items of a Bar or the sub items of an item; a change makes the owning Bar rebuild its strip.</summary>
    Public Class SubItemsCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseItem)

        Private ReadOnly m_Owner As Object

        Friend Sub New(ByVal owner As Object)
            m_Owner = owner
        End Sub

        Public Sub AddRange(ByVal items() As BaseItem)
            For Each item As BaseItem In items
                MyBase.Add(item)
            Next
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As BaseItem)
            MyBase.InsertItem(index, item)
            item.Parent = m_Owner
            OnChanged()
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Me(index).Parent = Nothing
            MyBase.RemoveItem(index)
            OnChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each item As BaseItem In Me
                item.Parent = Nothing
            Next
            MyBase.ClearItems()
            OnChanged()
        End Sub

        Private Sub OnChanged()
            Dim bar As Bar = TryCast(m_Owner, Bar)
            If bar Is Nothing AndAlso TypeOf m_Owner Is BaseItem Then bar = DirectCast(m_Owner, BaseItem).ContainerBar
            If bar IsNot Nothing Then bar.RequestRebuild()
        End Sub
    End Class
#End Region

#Region " BaseItem "
    ''' <summary>An item of a Bar. The Bar shows each item through a ToolStripItem (its view) made by CreateViews.</summary>
    Public MustInherit Class BaseItem
        Inherits System.ComponentModel.Component

        Private m_Name As String = ""
        Private m_Text As String = ""
        Private m_Visible As Boolean = True
        Private m_Enabled As Boolean = True
        Private ReadOnly m_SubItems As SubItemsCollection
        ''' <summary>The Bar or BaseItem that holds this item.</summary>
        Friend Parent As Object
        ''' <summary>The ToolStripItem that shows this item now (Nothing while not shown).</summary>
        Protected View As ToolStripItem

        Public Event Click As EventHandler

        Protected Sub New()
            MyBase.New()
            m_SubItems = New SubItemsCollection(Me)
        End Sub

#Region " Properties "
        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        Public Overridable Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal value As String)
                m_Text = If(value, "")
                UpdateView()
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal value As Boolean)
                m_Visible = value
                UpdateView()
            End Set
        End Property

        Public Property Enabled() As Boolean
            Get
                Return m_Enabled
            End Get
            Set(ByVal value As Boolean)
                m_Enabled = value
                UpdateView()
            End Set
        End Property

        Public ReadOnly Property SubItems() As SubItemsCollection
            Get
                Return m_SubItems
            End Get
        End Property

        ''' <summary>The Bar this item stands on, directly or through its parent items.</summary>
        Friend ReadOnly Property ContainerBar() As Bar
            Get
                Dim p As Object = Parent
                While TypeOf p Is BaseItem
                    p = DirectCast(p, BaseItem).Parent
                End While
                Return TryCast(p, Bar)
            End Get
        End Property
#End Region

#Region " View "
        ''' <summary>Adds the ToolStripItem(s) that show this item to target.</summary>
        Friend MustOverride Sub CreateViews(ByVal target As ToolStripItemCollection, ByVal topLevel As Boolean, ByVal menuBar As Boolean)

        ''' <summary>Copies the item's state into its view.</summary>
        Protected Overridable Sub UpdateView()
            If View Is Nothing Then Exit Sub
            View.Text = m_Text
            View.Visible = m_Visible
            View.Enabled = m_Enabled
        End Sub

        ''' <summary>Adds the views of the sub items to a drop-down item.</summary>
        Protected Sub CreateSubViews(ByVal owner As ToolStripDropDownItem)
            For Each item As BaseItem In m_SubItems
                item.CreateViews(owner.DropDownItems, False, False)
            Next
        End Sub

        Protected Sub View_Click(ByVal sender As Object, ByVal e As EventArgs)
            RaiseClick()
        End Sub

        ''' <summary>Raises Click on the item, then ItemClick on its Bar.</summary>
        Friend Sub RaiseClick()
            RaiseEvent Click(Me, EventArgs.Empty)
            Dim bar As Bar = ContainerBar
            If bar IsNot Nothing Then bar.OnItemClick(Me)
        End Sub
#End Region
    End Class
#End Region

#Region " ButtonItem "
    ''' <summary>A button on a Bar: a tool button, a drop-down button (with sub items) or a menu item.</summary>
    Public Class ButtonItem
        Inherits BaseItem

        Private m_Image As Image
        Private m_Checked As Boolean = False
        Private m_Tooltip As String = ""
        Private m_Cursor As Cursor
        Private m_ImageListSizeSelection As eButtonImageListSelection = eButtonImageListSelection.NotSet
        Private m_ImagePaddingHorizontal As Integer = 8
        Private m_ShowText As Boolean = True

        Public Sub New()
            MyBase.New()
        End Sub

#Region " Properties "
        Public Property Image() As Image
            Get
                Return m_Image
            End Get
            Set(ByVal value As Image)
                m_Image = value
                UpdateView()
            End Set
        End Property

        Public Property Checked() As Boolean
            Get
                Return m_Checked
            End Get
            Set(ByVal value As Boolean)
                m_Checked = value
                UpdateView()
            End Set
        End Property

        Public Property Tooltip() As String
            Get
                Return m_Tooltip
            End Get
            Set(ByVal value As String)
                m_Tooltip = If(value, "")
                UpdateView()
            End Set
        End Property

        ''' <summary>The mouse cursor over the item; kept, the strip shows its own cursor.</summary>
        Public Property Cursor() As Cursor
            Get
                Return m_Cursor
            End Get
            Set(ByVal value As Cursor)
                m_Cursor = value
            End Set
        End Property

        Public Property ImageListSizeSelection() As eButtonImageListSelection
            Get
                Return m_ImageListSizeSelection
            End Get
            Set(ByVal value As eButtonImageListSelection)
                ' Only stored; nothing in this stub reads it. In DotNetBar it chooses which image
                ' size from the image lists the button draws.
                m_ImageListSizeSelection = value
            End Set
        End Property

        Public Property ImagePaddingHorizontal() As Integer
            Get
                Return m_ImagePaddingHorizontal
            End Get
            Set(ByVal value As Integer)
                ' Only stored; the view's padding never changes. In DotNetBar this is the
                ' horizontal padding drawn around the button's image.
                m_ImagePaddingHorizontal = value
            End Set
        End Property

        ''' <summary>True while the item's drop-down (its sub items) is open; setting it opens or closes it.</summary>
        Public Property Expanded() As Boolean
            Get
                Dim dd As ToolStripDropDownItem = TryCast(View, ToolStripDropDownItem)
                Return dd IsNot Nothing AndAlso dd.DropDown.Visible
            End Get
            Set(ByVal value As Boolean)
                Dim dd As ToolStripDropDownItem = TryCast(View, ToolStripDropDownItem)
                If dd Is Nothing OrElse Not dd.HasDropDownItems Then Exit Property
                If value Then dd.ShowDropDown() Else dd.HideDropDown()
            End Set
        End Property
#End Region

        Public Sub Refresh()
            If View IsNot Nothing Then View.Invalidate()
        End Sub

        Friend Overrides Sub CreateViews(ByVal target As ToolStripItemCollection, ByVal topLevel As Boolean, ByVal menuBar As Boolean)
            If menuBar OrElse Not topLevel Then
                ' On a menu bar and in drop-downs the item is a menu item showing image and text.
                Dim mi As New ToolStripMenuItem()
                CreateSubViews(mi)
                View = mi
                m_ShowText = True
            ElseIf Me.SubItems.Count > 0 Then
                Dim db As New ToolStripDropDownButton()
                CreateSubViews(db)
                View = db
                m_ShowText = False
            Else
                View = New ToolStripButton()
                m_ShowText = False
            End If
            AddHandler View.Click, AddressOf View_Click
            UpdateView()
            target.Add(View)
        End Sub

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            If View Is Nothing Then Exit Sub
            View.Image = m_Image
            ' A toolbar button shows its image alone when it has one, else its text.
            If m_ShowText OrElse m_Image Is Nothing Then
                View.DisplayStyle = If(m_Image Is Nothing, ToolStripItemDisplayStyle.Text, ToolStripItemDisplayStyle.ImageAndText)
            Else
                View.DisplayStyle = ToolStripItemDisplayStyle.Image
            End If
            View.ToolTipText = If(m_Tooltip.Length > 0, m_Tooltip, Me.Text)
            If TypeOf View Is ToolStripButton Then DirectCast(View, ToolStripButton).Checked = m_Checked
            If TypeOf View Is ToolStripMenuItem Then DirectCast(View, ToolStripMenuItem).Checked = m_Checked
        End Sub
    End Class
#End Region

#Region " ProgressBarItem "
    ''' <summary>A progress bar on a Bar (from Minimum to Maximum); Value is kept within that range.</summary>
    Public Class ProgressBarItem
        Inherits BaseItem

        Private m_Minimum As Integer = 0
        Private m_Maximum As Integer = 100
        Private m_Value As Integer = 0
        Private m_Width As Integer = 100
        Private m_ChunkGradientAngle As Single = 0
        Private m_MenuVisibility As eMenuVisibility = eMenuVisibility.VisibleAlways
        Private m_RecentlyUsed As Boolean = False

        Public Sub New()
            MyBase.New()
        End Sub

#Region " Properties "
        Public Property Minimum() As Integer
            Get
                Return m_Minimum
            End Get
            Set(ByVal value As Integer)
                m_Minimum = Math.Min(value, m_Maximum)
                m_Value = Math.Max(m_Value, m_Minimum)
                UpdateView()
            End Set
        End Property

        Public Property Maximum() As Integer
            Get
                Return m_Maximum
            End Get
            Set(ByVal value As Integer)
                m_Maximum = Math.Max(m_Minimum, value)
                m_Value = Math.Min(m_Value, m_Maximum)
                UpdateView()
            End Set
        End Property

        Public Property Value() As Integer
            Get
                Return m_Value
            End Get
            Set(ByVal value As Integer)
                m_Value = Math.Max(m_Minimum, Math.Min(m_Maximum, value))
                UpdateView()
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return m_Width
            End Get
            Set(ByVal value As Integer)
                m_Width = value
                UpdateView()
            End Set
        End Property

        Public Property ChunkGradientAngle() As Single
            Get
                Return m_ChunkGradientAngle
            End Get
            Set(ByVal value As Single)
                ' Only stored; the ToolStripProgressBar view draws its own chunks. In DotNetBar
                ' this is the angle of the gradient that fills the progress chunks.
                m_ChunkGradientAngle = value
            End Set
        End Property

        Public Property MenuVisibility() As eMenuVisibility
            Get
                Return m_MenuVisibility
            End Get
            Set(ByVal value As eMenuVisibility)
                ' Only stored; this stub has no personalized menus, so the item always shows. In
                ' DotNetBar this decides whether the item appears in a menu before the menu is
                ' fully expanded.
                m_MenuVisibility = value
            End Set
        End Property

        Public Property RecentlyUsed() As Boolean
            Get
                Return m_RecentlyUsed
            End Get
            Set(ByVal value As Boolean)
                ' Only stored; nothing here tracks use. In DotNetBar this marks the item as
                ' recently used, which keeps it visible in personalized menus.
                m_RecentlyUsed = value
            End Set
        End Property
#End Region

        Friend Overrides Sub CreateViews(ByVal target As ToolStripItemCollection, ByVal topLevel As Boolean, ByVal menuBar As Boolean)
            View = New ToolStripProgressBar()
            UpdateView()
            target.Add(View)
        End Sub

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            Dim pb As ToolStripProgressBar = TryCast(View, ToolStripProgressBar)
            If pb Is Nothing Then Exit Sub
            pb.Minimum = m_Minimum
            pb.Maximum = m_Maximum
            pb.Value = m_Value
            pb.Width = m_Width
            pb.AutoSize = False
        End Sub
    End Class
#End Region

#Region " MdiWindowListItem "
    ''' <summary>Shows one button for each MDI child of the form that holds the Bar; a click activates that child.</summary>
    Public Class MdiWindowListItem
        Inherits BaseItem

        Private m_ShowWindowIcons As Boolean = False

        Public Sub New()
            MyBase.New()
        End Sub

        Public Property ShowWindowIcons() As Boolean
            Get
                Return m_ShowWindowIcons
            End Get
            Set(ByVal value As Boolean)
                m_ShowWindowIcons = value
                Dim bar As Bar = ContainerBar
                If bar IsNot Nothing Then bar.RequestRebuild()
            End Set
        End Property

        Friend Overrides Sub CreateViews(ByVal target As ToolStripItemCollection, ByVal topLevel As Boolean, ByVal menuBar As Boolean)
            View = Nothing
            If Not Me.Visible Then Exit Sub
            Dim bar As Bar = ContainerBar
            If bar Is Nothing Then Exit Sub
            Dim parentForm As Form = bar.FindForm()
            If parentForm Is Nothing OrElse Not parentForm.IsMdiContainer Then Exit Sub
            For Each child As Form In parentForm.MdiChildren
                Dim b As ToolStripItem
                If topLevel AndAlso Not menuBar Then b = New ToolStripButton() Else b = New ToolStripMenuItem()
                b.Text = child.Text
                b.Tag = child
                If m_ShowWindowIcons AndAlso child.Icon IsNot Nothing Then
                    b.Image = child.Icon.ToBitmap()
                    b.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                Else
                    b.DisplayStyle = ToolStripItemDisplayStyle.Text
                End If
                If TypeOf b Is ToolStripButton Then DirectCast(b, ToolStripButton).Checked = (child Is parentForm.ActiveMdiChild)
                If TypeOf b Is ToolStripMenuItem Then DirectCast(b, ToolStripMenuItem).Checked = (child Is parentForm.ActiveMdiChild)
                AddHandler b.Click, AddressOf Window_Click
                ' The list follows the children's titles and closing.
                RemoveHandler child.TextChanged, AddressOf bar.Child_TextChanged
                AddHandler child.TextChanged, AddressOf bar.Child_TextChanged
                RemoveHandler child.FormClosed, AddressOf bar.Child_FormClosed
                AddHandler child.FormClosed, AddressOf bar.Child_FormClosed
                target.Add(b)
            Next
        End Sub

        Private Sub Window_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim child As Form = TryCast(DirectCast(sender, ToolStripItem).Tag, Form)
            If child IsNot Nothing AndAlso Not child.IsDisposed Then child.Activate()
            RaiseClick()
        End Sub
    End Class
#End Region

#Region " DockContainerItem "
    ''' <summary>A page of a dock-container Bar: its Text names the page's tab, its Control is the page shown.</summary>
    Public Class DockContainerItem
        Inherits BaseItem

        Private m_Control As Control

        Public Sub New()
            MyBase.New()
        End Sub

        Public Property Control() As Control
            Get
                Return m_Control
            End Get
            Set(ByVal value As Control)
                m_Control = value
                Dim bar As Bar = ContainerBar
                If bar IsNot Nothing Then bar.RequestRebuild()
            End Set
        End Property

        Public Overrides Property Text() As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal value As String)
                MyBase.Text = value
                Dim bar As Bar = ContainerBar
                If bar IsNot Nothing Then bar.Invalidate()
            End Set
        End Property

        Friend Overrides Sub CreateViews(ByVal target As ToolStripItemCollection, ByVal topLevel As Boolean, ByVal menuBar As Boolean)
            ' A dock-container Bar shows the page itself (see Bar); on a toolbar the item has no view.
        End Sub
    End Class
#End Region

End Namespace
