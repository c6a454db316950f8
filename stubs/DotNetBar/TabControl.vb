' Stands in for DevComponents DotNetBar: TabControl and TabItem (a tab strip whose selected TabItem shows its AttachedControl).

Imports System.ComponentModel

Namespace DevComponents.DotNetBar

#Region " TabControl "
    ''' <summary>Draws a strip of tabs at its top; the selected tab's AttachedControl (a TabControlPanel) is shown below it, the other panels are hidden.</summary>
    Public Class TabControl
        Inherits System.Windows.Forms.Control
        Implements ISupportInitialize

        Private Const TabStripHeight As Integer = 23
        Private ReadOnly m_Tabs As TabsCollection
        Private m_SelectedTabIndex As Integer = -1
        Private m_SelectedTabFont As Font
        Private m_Style As eTabStripStyle = eTabStripStyle.Office2007Document
        Private m_TabLayoutType As eTabLayoutType = eTabLayoutType.FixedWithNavigationBox
        Private m_CanReorderTabs As Boolean = False
        Private m_Initializing As Boolean = False

        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
            m_Tabs = New TabsCollection(Me)
        End Sub

#Region " Properties "
        Public ReadOnly Property Tabs() As TabsCollection
            Get
                Return m_Tabs
            End Get
        End Property

        Public Property SelectedTabIndex() As Integer
            Get
                Return m_SelectedTabIndex
            End Get
            Set(ByVal value As Integer)
                m_SelectedTabIndex = value
                ApplySelection()
            End Set
        End Property

        Public Property SelectedTabFont() As Font
            Get
                Return If(m_SelectedTabFont, Me.Font)
            End Get
            Set(ByVal value As Font)
                m_SelectedTabFont = value
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>The look of the tab strip; kept, the strip is always drawn in one style.</summary>
        Public Property Style() As eTabStripStyle
            Get
                Return m_Style
            End Get
            Set(ByVal value As eTabStripStyle)
                m_Style = value
            End Set
        End Property

        Public Property TabLayoutType() As eTabLayoutType
            Get
                Return m_TabLayoutType
            End Get
            Set(ByVal value As eTabLayoutType)
                ' Only stored; GetTabRectangles always lays the tabs out in one row, sized to
                ' their text. In DotNetBar this chooses how tabs are sized and arranged.
                m_TabLayoutType = value
            End Set
        End Property

        Public Property CanReorderTabs() As Boolean
            Get
                Return m_CanReorderTabs
            End Get
            Set(ByVal value As Boolean)
                ' Only stored; no mouse handling here moves tabs. In DotNetBar, true lets the user
                ' drag tabs to a new order.
                m_CanReorderTabs = value
            End Set
        End Property

        ''' <summary>Panels docked Fill take the area under the tab strip.</summary>
        Public Overrides ReadOnly Property DisplayRectangle() As Rectangle
            Get
                Dim r As Rectangle = Me.ClientRectangle
                Return New Rectangle(r.Left, r.Top + TabStripHeight, r.Width, Math.Max(0, r.Height - TabStripHeight))
            End Get
        End Property
#End Region

#Region " Selection "
        ''' <summary>Shows the selected tab's panel and hides the others.</summary>
        Friend Sub ApplySelection()
            If m_Initializing Then Exit Sub
            For i As Integer = 0 To m_Tabs.Count - 1
                Dim c As Control = m_Tabs(i).AttachedControl
                If c Is Nothing Then Continue For
                Dim show As Boolean = (i = m_SelectedTabIndex)
                c.Visible = show
                If show Then c.BringToFront()
            Next
            Me.Invalidate()
        End Sub

        Private Function GetTabRectangles() As Rectangle()
            Dim rects(m_Tabs.Count - 1) As Rectangle
            Dim rtl As Boolean = (Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes)
            Dim x As Integer = If(rtl, Me.ClientSize.Width - 2, 2)
            For i As Integer = 0 To m_Tabs.Count - 1
                If Not m_Tabs(i).Visible Then
                    rects(i) = Rectangle.Empty
                    Continue For
                End If
                Dim f As Font = If(i = m_SelectedTabIndex, Me.SelectedTabFont, Me.Font)
                Dim w As Integer = TextRenderer.MeasureText(m_Tabs(i).Text, f).Width + 16
                If rtl Then
                    x -= w
                    rects(i) = New Rectangle(x, 2, w, TabStripHeight - 2)
                Else
                    rects(i) = New Rectangle(x, 2, w, TabStripHeight - 2)
                    x += w
                End If
            Next
            Return rects
        End Function

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button <> MouseButtons.Left Then Exit Sub
            Dim rects() As Rectangle = GetTabRectangles()
            For i As Integer = 0 To rects.Length - 1
                If rects(i).Contains(e.Location) Then
                    If i <> m_SelectedTabIndex Then Me.SelectedTabIndex = i
                    Exit For
                End If
            Next
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            ApplySelection()
        End Sub

        Protected Overrides Sub OnRightToLeftChanged(ByVal e As EventArgs)
            MyBase.OnRightToLeftChanged(e)
            Me.Invalidate()
        End Sub
#End Region

#Region " Painting "
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            Dim border As Color = ColorScheme.GetColor(eColorSchemePart.PanelBorder)
            Dim rects() As Rectangle = GetTabRectangles()
            Using p As New Pen(border)
                g.DrawLine(p, 0, TabStripHeight - 1, Me.ClientSize.Width, TabStripHeight - 1)
                For i As Integer = 0 To rects.Length - 1
                    If rects(i).IsEmpty Then Continue For
                    Dim r As Rectangle = rects(i)
                    Dim selected As Boolean = (i = m_SelectedTabIndex)
                    Using b As New SolidBrush(If(selected, Color.FromArgb(253, 253, 254), ColorScheme.GetColor(eColorSchemePart.PanelBackground2)))
                        g.FillRectangle(b, r)
                    End Using
                    g.DrawRectangle(p, r.X, r.Y, r.Width - 1, r.Height - If(selected, 0, 1))
                    Dim flags As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine
                    If Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes Then flags = flags Or TextFormatFlags.RightToLeft
                    TextRenderer.DrawText(g, m_Tabs(i).Text, If(selected, Me.SelectedTabFont, Me.Font), r, Color.Black, flags)
                Next
            End Using
        End Sub
#End Region

#Region " ISupportInitialize "
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            m_Initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            m_Initializing = False
            ApplySelection()
        End Sub
#End Region
    End Class
#End Region

#Region " TabsCollection "
    ''' <summary>The tabs of a TabControl, in strip order.</summary>
    Public Class TabsCollection
        Inherits System.Collections.ObjectModel.Collection(Of TabItem)

        Private ReadOnly m_Owner As TabControl

        Friend Sub New(ByVal owner As TabControl)
            m_Owner = owner
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TabItem)
            MyBase.InsertItem(index, item)
            item.Parent = m_Owner
            m_Owner.ApplySelection()
        End Sub
    End Class
#End Region

#Region " TabItem "
    ''' <summary>One tab: its Text is drawn on the strip, its AttachedControl is shown while it is selected.</summary>
    Public Class TabItem
        Inherits System.ComponentModel.Component

        Private m_AttachedControl As Control
        Private m_Name As String = ""
        Private m_Text As String = ""
        Private m_Visible As Boolean = True
        Friend Parent As TabControl

        Public Sub New(ByVal container As IContainer)
            MyBase.New()
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Property AttachedControl() As Control
            Get
                Return m_AttachedControl
            End Get
            Set(ByVal value As Control)
                m_AttachedControl = value
                Dim p As TabControlPanel = TryCast(value, TabControlPanel)
                If p IsNot Nothing AndAlso p.TabItem IsNot Me Then p.TabItem = Me
                If Parent IsNot Nothing Then Parent.ApplySelection()
            End Set
        End Property

        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal value As String)
                m_Text = If(value, "")
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal value As Boolean)
                m_Visible = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property
    End Class
#End Region

End Namespace
