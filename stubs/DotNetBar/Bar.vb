' Stands in for DevComponents DotNetBar: Bar, a toolbar / menu bar (shown through a ToolStrip or MenuStrip) or a dock container of pages.

Imports System.ComponentModel

Namespace DevComponents.DotNetBar

    ''' <summary>
    ''' A bar of items. As a toolbar or menu bar (MenuBar) it shows its Items through a ToolStrip/MenuStrip that fills it;
    ''' with LayoutType DockContainer it shows the Control of the selected DockContainerItem under a caption, with a tab
    ''' for each page at its bottom.
    ''' </summary>
    Public Class Bar
        Inherits System.Windows.Forms.Control
        Implements ISupportInitialize

        Private Const CaptionHeight As Integer = 20
        Private Const DockTabHeight As Integer = 23
        Private ReadOnly m_Items As SubItemsCollection
        Private m_Strip As ToolStrip
        Private m_Initializing As Boolean = False
        Private m_HookedForm As Form

        Private m_Style As eDotNetBarStyle = eDotNetBarStyle.Office2007
        Private m_LayoutType As eLayoutType = eLayoutType.Toolbar
        Private m_MenuBar As Boolean = False
        Private m_SelectedDockTab As Integer = 0
        Private m_AutoSyncBarCaption As Boolean = False
        Private m_Stretch As Boolean = False
        Private m_DockLine As Integer = 0
        Private m_DockSide As eDockSide = eDockSide.None
        Private m_GrabHandleStyle As eGrabHandleStyle = eGrabHandleStyle.None
        Private m_CanCustomize As Boolean = True
        Private m_CanAutoHide As Boolean = True
        Private m_CanDockBottom As Boolean = True
        Private m_CanDockLeft As Boolean = True
        Private m_CanDockRight As Boolean = True
        Private m_CanDockTab As Boolean = True
        Private m_CanDockTop As Boolean = True
        Private m_CanUndock As Boolean = True
        Private m_CloseSingleTab As Boolean = False

        ''' <summary>Raised after any item of the bar (or of its drop-downs) is clicked; sender is the item.</summary>
        Public Event ItemClick As EventHandler

        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
            m_Items = New SubItemsCollection(Me)
        End Sub

#Region " Properties "
        Public ReadOnly Property Items() As SubItemsCollection
            Get
                Return m_Items
            End Get
        End Property

        Public Property LayoutType() As eLayoutType
            Get
                Return m_LayoutType
            End Get
            Set(ByVal value As eLayoutType)
                m_LayoutType = value
                RequestRebuild()
            End Set
        End Property

        ''' <summary>True: the bar is the form's menu bar (items show as menus with image and text).</summary>
        Public Property MenuBar() As Boolean
            Get
                Return m_MenuBar
            End Get
            Set(ByVal value As Boolean)
                m_MenuBar = value
                RequestRebuild()
            End Set
        End Property

        ''' <summary>The index of the page shown by a dock-container bar.</summary>
        Public Property SelectedDockTab() As Integer
            Get
                Return m_SelectedDockTab
            End Get
            Set(ByVal value As Integer)
                m_SelectedDockTab = value
                RequestRebuild()
            End Set
        End Property

        ''' <summary>True: the caption of a dock-container bar shows the selected page's Text.</summary>
        Public Property AutoSyncBarCaption() As Boolean
            Get
                Return m_AutoSyncBarCaption
            End Get
            Set(ByVal value As Boolean)
                m_AutoSyncBarCaption = value
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>True: in a DockSite the bar takes the site's full width (or height).</summary>
        Public Property Stretch() As Boolean
            Get
                Return m_Stretch
            End Get
            Set(ByVal value As Boolean)
                m_Stretch = value
                If Me.Parent IsNot Nothing Then Me.Parent.PerformLayout()
            End Set
        End Property

        ''' <summary>The row of the bar in its DockSite (0 first).</summary>
        Public Property DockLine() As Integer
            Get
                Return m_DockLine
            End Get
            Set(ByVal value As Integer)
                m_DockLine = value
                If Me.Parent IsNot Nothing Then Me.Parent.PerformLayout()
            End Set
        End Property

        Public Property DockSide() As eDockSide
            Get
                Return m_DockSide
            End Get
            Set(ByVal value As eDockSide)
                m_DockSide = value
            End Set
        End Property

        ''' <summary>
        ''' In this stub the value is only stored and nothing reads it, since painting always uses
        ''' ColorScheme. In DotNetBar the style changes how the bar is drawn.
        ''' </summary>
        Public Property Style() As eDotNetBarStyle
            Get
                Return m_Style
            End Get
            Set(ByVal value As eDotNetBarStyle)
                m_Style = value
            End Set
        End Property

        ''' <summary>
        ''' In this stub the value is only stored, so no grab handle is ever drawn. DotNetBar draws
        ''' the chosen handle at the bar's edge.
        ''' </summary>
        Public Property GrabHandleStyle() As eGrabHandleStyle
            Get
                Return m_GrabHandleStyle
            End Get
            Set(ByVal value As eGrabHandleStyle)
                m_GrabHandleStyle = value
            End Set
        End Property

        ' What the user may do with the bar (customize, hide, drag it to another side); the bar stays where the form puts it.
        Public Property CanCustomize() As Boolean
            Get
                Return m_CanCustomize
            End Get
            Set(ByVal value As Boolean)
                m_CanCustomize = value
            End Set
        End Property

        Public Property CanAutoHide() As Boolean
            Get
                Return m_CanAutoHide
            End Get
            Set(ByVal value As Boolean)
                m_CanAutoHide = value
            End Set
        End Property

        Public Property CanDockBottom() As Boolean
            Get
                Return m_CanDockBottom
            End Get
            Set(ByVal value As Boolean)
                m_CanDockBottom = value
            End Set
        End Property

        Public Property CanDockLeft() As Boolean
            Get
                Return m_CanDockLeft
            End Get
            Set(ByVal value As Boolean)
                m_CanDockLeft = value
            End Set
        End Property

        Public Property CanDockRight() As Boolean
            Get
                Return m_CanDockRight
            End Get
            Set(ByVal value As Boolean)
                m_CanDockRight = value
            End Set
        End Property

        Public Property CanDockTab() As Boolean
            Get
                Return m_CanDockTab
            End Get
            Set(ByVal value As Boolean)
                m_CanDockTab = value
            End Set
        End Property

        Public Property CanDockTop() As Boolean
            Get
                Return m_CanDockTop
            End Get
            Set(ByVal value As Boolean)
                m_CanDockTop = value
            End Set
        End Property

        Public Property CanUndock() As Boolean
            Get
                Return m_CanUndock
            End Get
            Set(ByVal value As Boolean)
                m_CanUndock = value
            End Set
        End Property

        Public Property CloseSingleTab() As Boolean
            Get
                Return m_CloseSingleTab
            End Get
            Set(ByVal value As Boolean)
                m_CloseSingleTab = value
            End Set
        End Property

        ''' <summary>A dock-container bar keeps its caption and page tabs out of the area its pages fill.</summary>
        Public Overrides ReadOnly Property DisplayRectangle() As Rectangle
            Get
                Dim r As Rectangle = Me.ClientRectangle
                If m_LayoutType <> eLayoutType.DockContainer Then Return r
                Dim bottom As Integer = If(DockPages().Count > 1, DockTabHeight, 0)
                Return New Rectangle(r.Left, r.Top + CaptionHeight, r.Width, Math.Max(0, r.Height - CaptionHeight - bottom))
            End Get
        End Property
#End Region

#Region " Items "
        Friend Sub OnItemClick(ByVal item As BaseItem)
            RaiseEvent ItemClick(item, EventArgs.Empty)
        End Sub

        Friend Sub RequestRebuild()
            If m_Initializing Then Exit Sub
            Rebuild()
        End Sub

        ''' <summary>Makes the strip's items (or shows the selected page) anew from Items.</summary>
        Private Sub Rebuild()
            If m_LayoutType = eLayoutType.DockContainer Then
                If m_Strip IsNot Nothing Then
                    Me.Controls.Remove(m_Strip)
                    m_Strip.Dispose()
                    m_Strip = Nothing
                End If
                Dim pages As List(Of DockContainerItem) = DockPages()
                For i As Integer = 0 To pages.Count - 1
                    Dim c As Control = pages(i).Control
                    If c Is Nothing Then Continue For
                    c.Dock = DockStyle.Fill
                    c.Visible = (i = m_SelectedDockTab)
                Next
                Me.PerformLayout()
                Me.Invalidate()
                Exit Sub
            End If

            If m_Strip Is Nothing OrElse (TypeOf m_Strip Is MenuStrip) <> m_MenuBar Then
                If m_Strip IsNot Nothing Then
                    Me.Controls.Remove(m_Strip)
                    m_Strip.Dispose()
                End If
                m_Strip = If(m_MenuBar, New MenuStrip(), New ToolStrip())
                m_Strip.GripStyle = ToolStripGripStyle.Hidden
                m_Strip.AutoSize = False
                m_Strip.Dock = DockStyle.Fill
                m_Strip.ShowItemToolTips = True
                Me.Controls.Add(m_Strip)
            End If
            m_Strip.SuspendLayout()
            Dim old As New List(Of ToolStripItem)
            For Each v As ToolStripItem In m_Strip.Items
                old.Add(v)
            Next
            m_Strip.Items.Clear()
            For Each v As ToolStripItem In old
                v.Dispose()
            Next
            For Each item As BaseItem In m_Items
                item.CreateViews(m_Strip.Items, True, m_MenuBar)
            Next
            m_Strip.ResumeLayout(True)
        End Sub

        Private Function DockPages() As List(Of DockContainerItem)
            Dim pages As New List(Of DockContainerItem)
            For Each item As BaseItem In m_Items
                If TypeOf item Is DockContainerItem AndAlso item.Visible Then pages.Add(DirectCast(item, DockContainerItem))
            Next
            Return pages
        End Function

        Private Function HasWindowList() As Boolean
            For Each item As BaseItem In m_Items
                If TypeOf item Is MdiWindowListItem Then Return True
            Next
            Return False
        End Function
#End Region

#Region " MDI window list "
        ' A bar holding an MdiWindowListItem follows the MDI children of its form.
        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            HookForm()
        End Sub

        Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
            MyBase.OnParentChanged(e)
            HookForm()
        End Sub

        Private Sub HookForm()
            If Not HasWindowList() Then Exit Sub
            Dim f As Form = Me.FindForm()
            If f Is m_HookedForm Then Exit Sub
            If m_HookedForm IsNot Nothing Then RemoveHandler m_HookedForm.MdiChildActivate, AddressOf Form_MdiChildActivate
            m_HookedForm = f
            If f IsNot Nothing Then AddHandler f.MdiChildActivate, AddressOf Form_MdiChildActivate
            RequestRebuild()
        End Sub

        Private Sub Form_MdiChildActivate(ByVal sender As Object, ByVal e As EventArgs)
            RebuildLater()
        End Sub

        Friend Sub Child_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            RebuildLater()
        End Sub

        Friend Sub Child_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
            RebuildLater()
        End Sub

        ''' <summary>
        ''' Makes the window list again once the current event is over: a closed child leaves MdiChildren only after
        ''' FormClosed, and a window button that activates a child must not be replaced inside its own Click.
        ''' </summary>
        Private Sub RebuildLater()
            If Me.IsDisposed Then Exit Sub
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(AddressOf RequestRebuild))
            Else
                RequestRebuild()
            End If
        End Sub
#End Region

#Region " Dock container: caption and page tabs "
        Private Function GetDockTabRectangles(ByVal pages As List(Of DockContainerItem)) As Rectangle()
            Dim rects(pages.Count - 1) As Rectangle
            If pages.Count < 2 Then Return rects
            Dim rtl As Boolean = (Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes)
            Dim y As Integer = Me.ClientSize.Height - DockTabHeight
            Dim x As Integer = If(rtl, Me.ClientSize.Width - 2, 2)
            For i As Integer = 0 To pages.Count - 1
                Dim w As Integer = TextRenderer.MeasureText(pages(i).Text, Me.Font).Width + 12
                If rtl Then
                    x -= w
                    rects(i) = New Rectangle(x, y, w, DockTabHeight - 2)
                Else
                    rects(i) = New Rectangle(x, y, w, DockTabHeight - 2)
                    x += w
                End If
            Next
            Return rects
        End Function

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If m_LayoutType <> eLayoutType.DockContainer OrElse e.Button <> MouseButtons.Left Then Exit Sub
            Dim pages As List(Of DockContainerItem) = DockPages()
            Dim rects() As Rectangle = GetDockTabRectangles(pages)
            For i As Integer = 0 To rects.Length - 1
                If rects(i).Contains(e.Location) Then
                    If i <> m_SelectedDockTab Then
                        Me.SelectedDockTab = i
                        pages(i).RaiseClick()
                    End If
                    Exit For
                End If
            Next
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If m_LayoutType <> eLayoutType.DockContainer Then Exit Sub
            Dim g As Graphics = e.Graphics
            Dim pages As List(Of DockContainerItem) = DockPages()
            Dim border As Color = ColorScheme.GetColor(eColorSchemePart.PanelBorder)
            Dim rtl As Boolean = (Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes)
            ' Caption
            Dim cap As New Rectangle(0, 0, Me.ClientSize.Width, CaptionHeight)
            If cap.Width > 0 Then
                Using b As New Drawing2D.LinearGradientBrush(cap, ColorScheme.GetColor(eColorSchemePart.PanelBackground), ColorScheme.GetColor(eColorSchemePart.PanelBackground2), 90.0F)
                    g.FillRectangle(b, cap)
                End Using
            End If
            Dim caption As String = Me.Text
            If m_AutoSyncBarCaption AndAlso m_SelectedDockTab >= 0 AndAlso m_SelectedDockTab < pages.Count Then caption = pages(m_SelectedDockTab).Text
            Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or TextFormatFlags.Left
            If rtl Then flags = flags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
            Using bold As New Font(Me.Font, FontStyle.Bold)
                TextRenderer.DrawText(g, caption, bold, Rectangle.Inflate(cap, -4, 0), ColorScheme.GetColor(eColorSchemePart.PanelText), flags)
            End Using
            ' Page tabs
            Dim rects() As Rectangle = GetDockTabRectangles(pages)
            Using p As New Pen(border)
                For i As Integer = 0 To rects.Length - 1
                    If rects(i).IsEmpty Then Continue For
                    Dim selected As Boolean = (i = m_SelectedDockTab)
                    Using b As New SolidBrush(If(selected, Color.White, ColorScheme.GetColor(eColorSchemePart.PanelBackground2)))
                        g.FillRectangle(b, rects(i))
                    End Using
                    g.DrawRectangle(p, rects(i).X, rects(i).Y, rects(i).Width - 1, rects(i).Height - 1)
                    Dim tf As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine
                    If rtl Then tf = tf Or TextFormatFlags.RightToLeft
                    TextRenderer.DrawText(g, pages(i).Text, Me.Font, rects(i), Color.Black, tf)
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
            Rebuild()
        End Sub
#End Region

    End Class

End Namespace
