' Stands in for DevComponents DotNetBar: PanelEx, PanelDockContainer and TabControlPanel (panels painted from their Style).

Namespace DevComponents.DotNetBar

#Region " PanelEx "
    ''' <summary>A Panel that paints its Style (gradient background, border) and its Text.</summary>
    Public Class PanelEx
        Inherits System.Windows.Forms.Panel

        Private WithEvents m_Style As New ItemStyle
        Private m_CanvasColor As Color = SystemColors.Control
        Private m_ColorSchemeStyle As eDotNetBarStyle = eDotNetBarStyle.Office2007

        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        End Sub

#Region " Properties "
        Public ReadOnly Property Style() As ItemStyle
            Get
                Return m_Style
            End Get
        End Property

        ''' <summary>The colour behind the panel's rounded corners; kept, the panel paints square corners.</summary>
        Public Property CanvasColor() As Color
            Get
                Return m_CanvasColor
            End Get
            Set(ByVal value As Color)
                m_CanvasColor = value
            End Set
        End Property

        Public Property ColorSchemeStyle() As eDotNetBarStyle
            Get
                Return m_ColorSchemeStyle
            End Get
            Set(ByVal value As eDotNetBarStyle)
                ' Only stored; painting uses the Style alone. In DotNetBar this picks the colour
                ' scheme the panel's style colours come from.
                m_ColorSchemeStyle = value
            End Set
        End Property
#End Region

#Region " Painting "
        Private Sub m_Style_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles m_Style.Changed
            Dim fc As Color = m_Style.ForeColor.Resolved
            If Not fc.IsEmpty AndAlso fc <> Me.ForeColor Then Me.ForeColor = fc
            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            MyBase.OnPaintBackground(e)
            Try
                m_Style.PaintBackground(e.Graphics, Me.ClientRectangle)
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If String.IsNullOrEmpty(Me.Text) Then Exit Sub
            Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak
            Select Case m_Style.Alignment
                Case StringAlignment.Center : flags = flags Or TextFormatFlags.HorizontalCenter
                Case StringAlignment.Far : flags = flags Or TextFormatFlags.Right
                Case Else : flags = flags Or TextFormatFlags.Left
            End Select
            If Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes Then flags = flags Or TextFormatFlags.RightToLeft
            TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, Me.ClientRectangle, Me.ForeColor, flags)
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Me.Invalidate()
        End Sub
#End Region
    End Class
#End Region

#Region " PanelDockContainer "
    ''' <summary>The panel a DockContainerItem shows inside a dock-container Bar.</summary>
    Public Class PanelDockContainer
        Inherits PanelEx
    End Class
#End Region

#Region " TabControlPanel "
    ''' <summary>The panel a TabItem shows when its tab is selected.</summary>
    Public Class TabControlPanel
        Inherits PanelEx

        Private m_TabItem As TabItem

        Public Property TabItem() As TabItem
            Get
                Return m_TabItem
            End Get
            Set(ByVal value As TabItem)
                m_TabItem = value
                If value IsNot Nothing AndAlso value.AttachedControl IsNot Me Then value.AttachedControl = Me
            End Set
        End Property
    End Class
#End Region

End Namespace
