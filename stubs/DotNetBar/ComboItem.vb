' Stands in for DevComponents DotNetBar: DevComponents.Editors.ComboItem, an item of a ComboBoxEx.

Namespace DevComponents.Editors

    ''' <summary>An item of a ComboBoxEx: its Text is what the combo shows (DisplayMember "Text"), with an optional Image.</summary>
    Public Class ComboItem
        Inherits System.ComponentModel.Component

        Private m_Text As String = ""
        Private m_Image As Image
        Private m_TextAlignment As StringAlignment = StringAlignment.Near

        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal value As String)
                m_Text = If(value, "")
            End Set
        End Property

        Public Property Image() As Image
            Get
                Return m_Image
            End Get
            Set(ByVal value As Image)
                m_Image = value
            End Set
        End Property

        Public Property TextAlignment() As StringAlignment
            Get
                Return m_TextAlignment
            End Get
            Set(ByVal value As StringAlignment)
                m_TextAlignment = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return m_Text
        End Function
    End Class

End Namespace
