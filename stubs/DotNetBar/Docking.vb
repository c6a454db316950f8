' Stands in for DevComponents DotNetBar: DotNetBarManager, DockSite and the document-dock layout objects of a form's docked bars.

Imports System.ComponentModel

Namespace DevComponents.DotNetBar

#Region " DockSite "
    ''' <summary>
    ''' A strip along one side of a form that holds bars. Bars on a Top/Bottom site stand in rows (by DockLine), bars on a
    ''' Left/Right site side by side; a Stretch bar takes the site's full width (height).
    ''' </summary>
    Public Class DockSite
        Inherits System.Windows.Forms.Control

        Private m_DocumentDockContainer As DocumentDockContainer

        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        ''' <summary>The sizes the designer gave the site's bars; kept, the site lays its bars out itself.</summary>
        Public Property DocumentDockContainer() As DocumentDockContainer
            Get
                Return m_DocumentDockContainer
            End Get
            Set(ByVal value As DocumentDockContainer)
                m_DocumentDockContainer = value
            End Set
        End Property

        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            ' The site places its bars itself; their Dock settings are not applied.
            Dim bars As New List(Of Bar)
            For Each c As Control In Me.Controls
                If TypeOf c Is Bar AndAlso c.Visible Then bars.Add(DirectCast(c, Bar))
            Next
            Dim order As New List(Of Bar)(bars)
            order.Sort(Function(a As Bar, b As Bar)
                           If a.DockLine <> b.DockLine Then Return a.DockLine.CompareTo(b.DockLine)
                           Return bars.IndexOf(a).CompareTo(bars.IndexOf(b))
                       End Function)
            Dim r As Rectangle = Me.ClientRectangle
            If Me.Dock = DockStyle.Left OrElse Me.Dock = DockStyle.Right Then
                Dim total As Integer = 0
                For Each b As Bar In order
                    total += b.Width
                Next
                ' On a right-hand site the bars keep to the right edge, leaving the rest at the left.
                Dim x As Integer = If(Me.Dock = DockStyle.Right, Math.Max(0, r.Width - total), 0)
                For Each b As Bar In order
                    b.SetBounds(x, 0, b.Width, If(b.Stretch, r.Height, b.Height))
                    x += b.Width
                Next
            Else
                Dim y As Integer = 0
                For Each b As Bar In order
                    b.SetBounds(If(b.Stretch, 0, b.Left), y, If(b.Stretch, r.Width, b.Width), b.Height)
                    y += b.Height
                Next
            End If
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            Me.PerformLayout()
        End Sub

        Protected Overrides Sub OnControlRemoved(ByVal e As ControlEventArgs)
            MyBase.OnControlRemoved(e)
            Me.PerformLayout()
        End Sub
    End Class
#End Region

#Region " Document layout "
    ''' <summary>One entry of a document-dock layout.</summary>
    Public Class DocumentBaseContainer
    End Class

    ''' <summary>A bar of a document-dock layout with the size the designer gave it.</summary>
    Public Class DocumentBarContainer
        Inherits DocumentBaseContainer

        Private ReadOnly m_Bar As Bar
        Private ReadOnly m_Size As Size

        Public Sub New(ByVal bar As Bar, ByVal width As Integer, ByVal height As Integer)
            m_Bar = bar
            m_Size = New Size(width, height)
        End Sub
    End Class

    ''' <summary>The layout of the bars of a DockSite: its entries and the direction they stand in.</summary>
    Public Class DocumentDockContainer
        Inherits DocumentBaseContainer

        Private ReadOnly m_Documents As New List(Of DocumentBaseContainer)
        Private ReadOnly m_Orientation As eOrientation = eOrientation.Horizontal

        Public Sub New()
        End Sub

        Public Sub New(ByVal documents() As DocumentBaseContainer, ByVal orientation As eOrientation)
            If documents IsNot Nothing Then m_Documents.AddRange(documents)
            m_Orientation = orientation
        End Sub
    End Class
#End Region

#Region " DotNetBarManager "
    ''' <summary>
    ''' Names the dock sites of a form. The shortcuts listed in AutoDispatchShortcuts are left to the focused control
    ''' (the manager binds no shortcut of its own).
    ''' </summary>
    Public Class DotNetBarManager
        Inherits System.ComponentModel.Component

        Private ReadOnly m_AutoDispatchShortcuts As New List(Of eShortcut)
        Private m_ParentForm As Form
        Private m_Style As eDotNetBarStyle = eDotNetBarStyle.Office2007
        Private m_DefinitionName As String = ""
        Private m_EnableFullSizeDock As Boolean = True
        Private m_TopDockSite, m_BottomDockSite, m_LeftDockSite, m_RightDockSite As DockSite
        Private m_ToolbarTopDockSite, m_ToolbarBottomDockSite, m_ToolbarLeftDockSite, m_ToolbarRightDockSite As DockSite

        Public Sub New(ByVal container As IContainer)
            MyBase.New()
            If container IsNot Nothing Then container.Add(Me)
        End Sub

#Region " Properties "
        Public ReadOnly Property AutoDispatchShortcuts() As List(Of eShortcut)
            Get
                Return m_AutoDispatchShortcuts
            End Get
        End Property

        Public Property ParentForm() As Form
            Get
                Return m_ParentForm
            End Get
            Set(ByVal value As Form)
                m_ParentForm = value
            End Set
        End Property

        Public Property Style() As eDotNetBarStyle
            Get
                Return m_Style
            End Get
            Set(ByVal value As eDotNetBarStyle)
                m_Style = value
            End Set
        End Property

        ''' <summary>The file of a saved bar layout; an empty name means the layout of the designer.</summary>
        Public Property DefinitionName() As String
            Get
                Return m_DefinitionName
            End Get
            Set(ByVal value As String)
                m_DefinitionName = value
            End Set
        End Property

        Public Property EnableFullSizeDock() As Boolean
            Get
                Return m_EnableFullSizeDock
            End Get
            Set(ByVal value As Boolean)
                m_EnableFullSizeDock = value
            End Set
        End Property

        Public Property TopDockSite() As DockSite
            Get
                Return m_TopDockSite
            End Get
            Set(ByVal value As DockSite)
                m_TopDockSite = value
            End Set
        End Property

        Public Property BottomDockSite() As DockSite
            Get
                Return m_BottomDockSite
            End Get
            Set(ByVal value As DockSite)
                m_BottomDockSite = value
            End Set
        End Property

        Public Property LeftDockSite() As DockSite
            Get
                Return m_LeftDockSite
            End Get
            Set(ByVal value As DockSite)
                m_LeftDockSite = value
            End Set
        End Property

        Public Property RightDockSite() As DockSite
            Get
                Return m_RightDockSite
            End Get
            Set(ByVal value As DockSite)
                m_RightDockSite = value
            End Set
        End Property

        Public Property ToolbarTopDockSite() As DockSite
            Get
                Return m_ToolbarTopDockSite
            End Get
            Set(ByVal value As DockSite)
                m_ToolbarTopDockSite = value
            End Set
        End Property

        Public Property ToolbarBottomDockSite() As DockSite
            Get
                Return m_ToolbarBottomDockSite
            End Get
            Set(ByVal value As DockSite)
                m_ToolbarBottomDockSite = value
            End Set
        End Property

        Public Property ToolbarLeftDockSite() As DockSite
            Get
                Return m_ToolbarLeftDockSite
            End Get
            Set(ByVal value As DockSite)
                m_ToolbarLeftDockSite = value
            End Set
        End Property

        Public Property ToolbarRightDockSite() As DockSite
            Get
                Return m_ToolbarRightDockSite
            End Get
            Set(ByVal value As DockSite)
                m_ToolbarRightDockSite = value
            End Set
        End Property
#End Region
    End Class
#End Region

End Namespace
