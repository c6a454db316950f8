' Stands in for DevComponents DotNetBar: ItemStyle / ColorEx / ElementStyle, the style objects of PanelEx and TextBoxX.

Imports System.Drawing.Drawing2D

Namespace DevComponents.DotNetBar

#Region " ColorScheme "
    ''' <summary>The colours of the Office 2007 (blue) scheme that the ColorSchemePart values name.</summary>
    Friend NotInheritable Class ColorScheme
        Private Sub New()
        End Sub

        Public Shared Function GetColor(ByVal part As eColorSchemePart) As Color
            Select Case part
                Case eColorSchemePart.PanelBackground : Return Color.FromArgb(227, 239, 255)
                Case eColorSchemePart.PanelBackground2 : Return Color.FromArgb(175, 210, 255)
                Case eColorSchemePart.PanelBorder, eColorSchemePart.ItemBorder, eColorSchemePart.BarDockedBorder
                    Return Color.FromArgb(101, 147, 207)
                Case eColorSchemePart.PanelText : Return Color.FromArgb(21, 66, 139)
                Case eColorSchemePart.ItemBackground : Return Color.FromArgb(255, 255, 255)
                Case eColorSchemePart.ItemBackground2 : Return Color.FromArgb(227, 239, 255)
                Case eColorSchemePart.ItemText : Return Color.Black
                Case Else : Return Color.Empty
            End Select
        End Function
    End Class
#End Region

#Region " ColorEx "
    ''' <summary>A colour given either directly (Color) or as a part of the colour scheme (ColorSchemePart).</summary>
    Public Class ColorEx
        Private m_Color As Color = Color.Empty
        Private m_Part As eColorSchemePart = eColorSchemePart.None
        Friend Event Changed As EventHandler

        Public Property Color() As Color
            Get
                Return m_Color
            End Get
            Set(ByVal value As Color)
                m_Color = value
                m_Part = eColorSchemePart.None
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property ColorSchemePart() As eColorSchemePart
            Get
                Return m_Part
            End Get
            Set(ByVal value As eColorSchemePart)
                m_Part = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The colour to paint with: the scheme part when one is set, else Color.</summary>
        Friend ReadOnly Property Resolved() As Color
            Get
                If m_Part <> eColorSchemePart.None Then Return ColorScheme.GetColor(m_Part)
                Return m_Color
            End Get
        End Property
    End Class
#End Region

#Region " ItemStyle "
    ''' <summary>Background, border and text style of a PanelEx.</summary>
    Public Class ItemStyle
        ''' <summary>
        ''' The library's ItemStyle has many more settings, such as a background image and a font;
        ''' only the colours, alignment, border and gradient angle are kept here.
        ''' </summary>
        Private WithEvents m_BackColor1 As New ColorEx
        Private WithEvents m_BackColor2 As New ColorEx
        Private WithEvents m_BorderColor As New ColorEx
        Private WithEvents m_ForeColor As New ColorEx
        Private m_Alignment As StringAlignment = StringAlignment.Near
        Private m_Border As eBorderType = eBorderType.None
        Private m_BorderSide As eBorderSide = eBorderSide.All
        Private m_GradientAngle As Integer = 90
        Friend Event Changed As EventHandler

        Public ReadOnly Property BackColor1() As ColorEx
            Get
                Return m_BackColor1
            End Get
        End Property

        Public ReadOnly Property BackColor2() As ColorEx
            Get
                Return m_BackColor2
            End Get
        End Property

        Public ReadOnly Property BorderColor() As ColorEx
            Get
                Return m_BorderColor
            End Get
        End Property

        Public ReadOnly Property ForeColor() As ColorEx
            Get
                Return m_ForeColor
            End Get
        End Property

        Public Property Alignment() As StringAlignment
            Get
                Return m_Alignment
            End Get
            Set(ByVal value As StringAlignment)
                m_Alignment = value
                OnChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Border() As eBorderType
            Get
                Return m_Border
            End Get
            Set(ByVal value As eBorderType)
                m_Border = value
                OnChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property BorderSide() As eBorderSide
            Get
                Return m_BorderSide
            End Get
            Set(ByVal value As eBorderSide)
                m_BorderSide = value
                OnChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property GradientAngle() As Integer
            Get
                Return m_GradientAngle
            End Get
            Set(ByVal value As Integer)
                m_GradientAngle = value
                OnChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Private Sub OnChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_BackColor1.Changed, m_BackColor2.Changed, m_BorderColor.Changed, m_ForeColor.Changed
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

#Region " Painting "
        ''' <summary>Fills the background (gradient BackColor1 to BackColor2) and draws the border on the given sides.</summary>
        Friend Sub PaintBackground(ByVal g As Graphics, ByVal r As Rectangle)
            If r.Width <= 0 OrElse r.Height <= 0 Then Exit Sub
            Dim c1 As Color = m_BackColor1.Resolved
            Dim c2 As Color = m_BackColor2.Resolved
            If Not c1.IsEmpty Then
                If c2.IsEmpty OrElse c2 = c1 Then
                    Using b As New SolidBrush(c1)
                        g.FillRectangle(b, r)
                    End Using
                Else
                    Using b As New LinearGradientBrush(r, c1, c2, m_GradientAngle)
                        g.FillRectangle(b, r)
                    End Using
                End If
            End If
            Dim bc As Color = m_BorderColor.Resolved
            If m_Border <> eBorderType.None AndAlso Not bc.IsEmpty Then
                Using p As New Pen(bc)
                    If (m_BorderSide And eBorderSide.Left) <> 0 Then g.DrawLine(p, r.Left, r.Top, r.Left, r.Bottom - 1)
                    If (m_BorderSide And eBorderSide.Right) <> 0 Then g.DrawLine(p, r.Right - 1, r.Top, r.Right - 1, r.Bottom - 1)
                    If (m_BorderSide And eBorderSide.Top) <> 0 Then g.DrawLine(p, r.Left, r.Top, r.Right - 1, r.Top)
                    If (m_BorderSide And eBorderSide.Bottom) <> 0 Then g.DrawLine(p, r.Left, r.Bottom - 1, r.Right - 1, r.Bottom - 1)
                End Using
            End If
        End Sub
#End Region
    End Class
#End Region

#Region " ElementStyle "
    ''' <summary>The border style of a TextBoxX; Class names the style ("TextBoxBorder").</summary>
    Public Class ElementStyle
        ''' <summary>
        ''' Class is the only setting here; the library's ElementStyle also carries its own colours,
        ''' borders and padding.
        ''' </summary>
        Private m_Class As String = ""

        Public Property [Class]() As String
            Get
                Return m_Class
            End Get
            Set(ByVal value As String)
                m_Class = value
            End Set
        End Property
    End Class
#End Region

End Namespace
