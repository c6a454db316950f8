' Stands in for DevComponents DotNetBar: ButtonX and LabelX (a Button and a Label with DotNetBar's extra properties).

Namespace DevComponents.DotNetBar

#Region " Tooltips "
    ''' <summary>One ToolTip component shows the Tooltip text of every ButtonX.</summary>
    Friend NotInheritable Class SharedToolTip
        Private Sub New()
        End Sub

        Private Shared m_Tip As ToolTip

        Public Shared Sub SetText(ByVal c As Control, ByVal text As String)
            If m_Tip Is Nothing Then m_Tip = New ToolTip()
            m_Tip.SetToolTip(c, text)
        End Sub
    End Class
#End Region

#Region " ButtonX "
    ''' <summary>
    ''' Built on the WinForms Button, so it behaves and looks like a Button plus the properties
    ''' below; the library's ButtonX is its own self-drawn control, not a Button subclass.
    ''' </summary>
    Public Class ButtonX
        Inherits System.Windows.Forms.Button

        Private m_Tooltip As String = ""
        Private m_ColorTable As eButtonColor = eButtonColor.Flat
        Private m_ImagePosition As eImagePosition = eImagePosition.Left
        Private m_ImageFixedSize As Size = Size.Empty
        Private m_Image As Image

        Public Sub New()
            MyBase.New()
            Me.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
            Me.UseVisualStyleBackColor = True
        End Sub

#Region " Properties "
        Public Property Tooltip() As String
            Get
                Return m_Tooltip
            End Get
            Set(ByVal value As String)
                m_Tooltip = If(value, "")
                SharedToolTip.SetText(Me, m_Tooltip)
            End Set
        End Property

        ''' <summary>The colour table of the button; kept, the button keeps the system look.</summary>
        Public Property ColorTable() As eButtonColor
            Get
                Return m_ColorTable
            End Get
            Set(ByVal value As eButtonColor)
                m_ColorTable = value
            End Set
        End Property

        ''' <summary>Where the image stands beside the text.</summary>
        Public Property ImagePosition() As eImagePosition
            Get
                Return m_ImagePosition
            End Get
            Set(ByVal value As eImagePosition)
                m_ImagePosition = value
                Select Case value
                    Case eImagePosition.Right : Me.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
                    Case Else : Me.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
                End Select
            End Set
        End Property

        ''' <summary>The image; drawn at ImageFixedSize when that is set.</summary>
        Public Shadows Property Image() As Image
            Get
                Return m_Image
            End Get
            Set(ByVal value As Image)
                m_Image = value
                ApplyImage()
            End Set
        End Property

        Public Property ImageFixedSize() As Size
            Get
                Return m_ImageFixedSize
            End Get
            Set(ByVal value As Size)
                m_ImageFixedSize = value
                ApplyImage()
            End Set
        End Property
#End Region

        Private Sub ApplyImage()
            If m_Image Is Nothing OrElse m_ImageFixedSize.IsEmpty OrElse m_Image.Size = m_ImageFixedSize Then
                MyBase.Image = m_Image
            Else
                MyBase.Image = New Bitmap(m_Image, m_ImageFixedSize)
            End If
        End Sub
    End Class
#End Region

#Region " LabelX "
    ''' <summary>A transparent Label; TextAlignment sets the horizontal alignment of its text.</summary>
    Public Class LabelX
        Inherits System.Windows.Forms.Label

        Private m_TextAlignment As StringAlignment = StringAlignment.Near

        Public Sub New()
            MyBase.New()
            Me.BackColor = Color.Transparent
            Me.TextAlign = ContentAlignment.MiddleLeft
        End Sub

        ''' <summary>
        ''' Only the horizontal place follows this value and the text stays vertically centred,
        ''' whereas the library's LabelX also has TextLineAlignment for the vertical place.
        ''' </summary>
        Public Property TextAlignment() As StringAlignment
            Get
                Return m_TextAlignment
            End Get
            Set(ByVal value As StringAlignment)
                m_TextAlignment = value
                Select Case value
                    Case StringAlignment.Center : Me.TextAlign = ContentAlignment.MiddleCenter
                    Case StringAlignment.Far : Me.TextAlign = ContentAlignment.MiddleRight
                    Case Else : Me.TextAlign = ContentAlignment.MiddleLeft
                End Select
            End Set
        End Property
    End Class
#End Region

End Namespace
