' Stands in for DevComponents DotNetBar: the DevComponents.DotNetBar.Controls editors (TextBoxX, ComboBoxEx, CheckBoxX, ProgressBarX, ReflectionImage).

Imports System.Drawing.Imaging

Namespace DevComponents.DotNetBar.Controls

#Region " TextBoxX "
    ''' <summary>A TextBox that shows WatermarkText while empty and unfocused, and highlights itself while focused.</summary>
    Public Class TextBoxX
        Inherits System.Windows.Forms.TextBox

        Private Const WM_PAINT As Integer = &HF
        ''' <summary>
        ''' Border is only stored, and nothing here paints from it; the library's TextBoxX draws its
        ''' border from this style.
        ''' </summary>
        Private ReadOnly m_Border As New ElementStyle
        Private m_FocusHighlightEnabled As Boolean = False
        Private m_WatermarkText As String = ""
        Private m_WatermarkFont As Font
        Private m_BackColorBeforeFocus As Color = Color.Empty

        Public ReadOnly Property Border() As ElementStyle
            Get
                Return m_Border
            End Get
        End Property

        Public Property FocusHighlightEnabled() As Boolean
            Get
                Return m_FocusHighlightEnabled
            End Get
            Set(ByVal value As Boolean)
                m_FocusHighlightEnabled = value
            End Set
        End Property

        Public Property WatermarkText() As String
            Get
                Return m_WatermarkText
            End Get
            Set(ByVal value As String)
                m_WatermarkText = If(value, "")
                Me.Invalidate()
            End Set
        End Property

        Public Property WatermarkFont() As Font
            Get
                Return If(m_WatermarkFont, Me.Font)
            End Get
            Set(ByVal value As Font)
                m_WatermarkFont = value
                Me.Invalidate()
            End Set
        End Property

#Region " Focus highlight "
        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            If m_FocusHighlightEnabled AndAlso Not Me.ReadOnly Then
                m_BackColorBeforeFocus = Me.BackColor
                ' The highlight colour is fixed here; the library's TextBoxX takes it from its
                ' FocusHighlightColor property.
                Me.BackColor = Color.FromArgb(255, 255, 213)
            End If
            MyBase.OnEnter(e)
            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            If Not m_BackColorBeforeFocus.IsEmpty Then
                Me.BackColor = m_BackColorBeforeFocus
                m_BackColorBeforeFocus = Color.Empty
            End If
            MyBase.OnLeave(e)
            Me.Invalidate()
        End Sub
#End Region

#Region " Watermark "
        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Me.Invalidate()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            MyBase.WndProc(m)
            If m.Msg = WM_PAINT AndAlso m_WatermarkText.Length > 0 AndAlso Me.TextLength = 0 AndAlso Not Me.Focused Then
                Using g As Graphics = Me.CreateGraphics()
                    Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.Left
                    If Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes Then flags = flags Or TextFormatFlags.Right Or TextFormatFlags.RightToLeft
                    TextRenderer.DrawText(g, m_WatermarkText, Me.WatermarkFont, Me.ClientRectangle, SystemColors.GrayText, flags)
                End Using
            End If
        End Sub
#End Region
    End Class
#End Region

#Region " ComboBoxEx "
    ''' <summary>A ComboBox that draws its items itself: a ComboItem with its Image and TextAlignment, any other item by its display text.</summary>
    Public Class ComboBoxEx
        Inherits System.Windows.Forms.ComboBox

        Public Sub New()
            MyBase.New()
            Me.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        End Sub

        Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
            e.DrawBackground()
            If e.Index >= 0 AndAlso e.Index < Me.Items.Count Then
                Dim item As Object = Me.Items(e.Index)
                Dim r As Rectangle = e.Bounds
                Dim rtl As Boolean = (Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes)
                ' A ComboItem's TextAlignment is taken as it stands (Far = right side); other items keep to the reading side.
                Dim alignment As StringAlignment = If(rtl, StringAlignment.Far, StringAlignment.Near)
                Dim ci As DevComponents.Editors.ComboItem = TryCast(item, DevComponents.Editors.ComboItem)
                If ci IsNot Nothing Then
                    alignment = ci.TextAlignment
                    If ci.Image IsNot Nothing Then
                        Dim s As Integer = Math.Min(r.Height - 2, ci.Image.Height)
                        Dim imgRect As New Rectangle(If(rtl, r.Right - s - 2, r.Left + 2), r.Top + (r.Height - s) \ 2, s, s)
                        e.Graphics.DrawImage(ci.Image, imgRect)
                        If rtl Then r.Width -= s + 4 Else r = New Rectangle(r.Left + s + 4, r.Top, r.Width - s - 4, r.Height)
                    End If
                End If
                Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis
                Select Case alignment
                    Case StringAlignment.Center : flags = flags Or TextFormatFlags.HorizontalCenter
                    Case StringAlignment.Far : flags = flags Or TextFormatFlags.Right
                    Case Else : flags = flags Or TextFormatFlags.Left
                End Select
                If rtl Then flags = flags Or TextFormatFlags.RightToLeft
                TextRenderer.DrawText(e.Graphics, Me.GetItemText(item), e.Font, r, e.ForeColor, flags)
            End If
            e.DrawFocusRectangle()
            MyBase.OnDrawItem(e)
        End Sub
    End Class
#End Region

#Region " CheckBoxX "
    ''' <summary>A CheckBox whose CheckValue is "Y" when checked and "N" when not.</summary>
    Public Class CheckBoxX
        Inherits System.Windows.Forms.CheckBox

        ''' <summary>
        ''' Both values are fixed here; the library's CheckBoxX lets CheckValueChecked and
        ''' CheckValueUnchecked be set and also has an indeterminate value.
        ''' </summary>
        Private Const CheckValueChecked As String = "Y"
        Private Const CheckValueUnchecked As String = "N"

        Public Sub New()
            MyBase.New()
            Me.BackColor = Color.Transparent
        End Sub

        Public Property CheckValue() As Object
            Get
                Return If(Me.Checked, CheckValueChecked, CheckValueUnchecked)
            End Get
            Set(ByVal value As Object)
                Me.Checked = (value IsNot Nothing AndAlso String.Equals(value.ToString(), CheckValueChecked))
            End Set
        End Property
    End Class
#End Region

#Region " ProgressBarX "
    Public Class ProgressBarX
        Inherits System.Windows.Forms.ProgressBar
    End Class
#End Region

#Region " ReflectionImage "
    ''' <summary>Shows its Image with a faded mirror image below it.</summary>
    Public Class ReflectionImage
        Inherits System.Windows.Forms.Control

        Private m_Image As Image

        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
            Me.BackColor = Color.Transparent
            Me.TabStop = False
        End Sub

        Public Property Image() As Image
            Get
                Return m_Image
            End Get
            Set(ByVal value As Image)
                m_Image = value
                Me.Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If m_Image Is Nothing Then Exit Sub
            ' The image takes the upper part (at most its own size, keeping its proportions) and
            ' its reflection the rest below it.
            Dim w As Integer = Math.Min(Me.ClientSize.Width, m_Image.Width)
            Dim h As Integer = CInt(m_Image.Height * (w / Math.Max(1, m_Image.Width)))
            Dim maxH As Integer = CInt(Me.ClientSize.Height * 2 / 3)
            If h > maxH Then
                w = CInt(w * (maxH / Math.Max(1, h)))
                h = maxH
            End If
            If w <= 0 OrElse h <= 0 Then Exit Sub
            Dim x As Integer = (Me.ClientSize.Width - w) \ 2
            e.Graphics.DrawImage(m_Image, New Rectangle(x, 0, w, h))
            Dim rh As Integer = Math.Min(h, Me.ClientSize.Height - h)
            If rh <= 0 Then Exit Sub
            Dim cm As New ColorMatrix()
            cm.Matrix33 = 0.3F
            Using ia As New ImageAttributes()
                ia.SetColorMatrix(cm)
                ' The destination points (upper-left, upper-right, lower-left) flip the image upside down.
                Dim pts() As Point = {New Point(x, h + rh), New Point(x + w, h + rh), New Point(x, h)}
                e.Graphics.DrawImage(m_Image, pts, New Rectangle(0, m_Image.Height - CInt(m_Image.Height * rh / h), m_Image.Width, CInt(m_Image.Height * rh / h)), GraphicsUnit.Pixel, ia)
            End Using
        End Sub
    End Class
#End Region

End Namespace
