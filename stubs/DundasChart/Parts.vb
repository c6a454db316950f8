' Stands in for the Dundas chart: the parts a Chart holds (chart areas with their axes, legends, series) and the
' collections that find them by name, with the members that the form's designer and code set.
Namespace Dundas.Charting.WinControl

#Region " Collections "
    ''' <summary>A list of named chart parts; Item(name) finds one by its Name.</summary>
    Public Class NamedCollection(Of T As INamedPart)
        Inherits System.Collections.ObjectModel.Collection(Of T)

        Friend Owner As Chart

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As T
            Get
                For Each part As T In Me
                    If part.Name = name Then Return part
                Next
                Throw New ArgumentException("A chart element with the name '" & name & "' could not be found in the collection.")
            End Get
        End Property

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            MyBase.InsertItem(index, item)
            If Owner IsNot Nothing Then Owner.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            If Owner IsNot Nothing Then Owner.Invalidate()
        End Sub
    End Class

    Public Interface INamedPart
        Property Name As String
    End Interface
#End Region

#Region " ChartArea and its axes "
    Public Class ChartArea
        Implements INamedPart

        Public Property Name As String = "Default" Implements INamedPart.Name
        Public Property BackColor As Color = Color.White
        Public Property BorderColor As Color = Color.Black
        Public Property BorderStyle As ChartDashStyle = ChartDashStyle.NotSet
        Public Property ShadowOffset As Integer = 0
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisX2 As New Axis
        Public ReadOnly Property AxisY As New Axis
        Public ReadOnly Property AxisY2 As New Axis
    End Class

    Public Class Axis
        Public ReadOnly Property MajorGrid As New Grid
        Public ReadOnly Property MinorGrid As New Grid With {.Enabled = False}
        Public ReadOnly Property LabelStyle As New LabelStyle
        ''' <summary>Kept; the stand-in always gives each category a whole slot.</summary>
        Public Property Margin As Boolean = True
        ''' <summary>Label every Interval-th category of the X axis; 0 lets the chart choose.</summary>
        Public Property Interval As Double = 0
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property LineColor As Color = Color.Black
    End Class

    Public Class LabelStyle
        Public Property Font As Font = New Font("Tahoma", 8.0!)
        ''' <summary>Degrees the labels are turned by (-90 reads bottom to top).</summary>
        Public Property FontAngle As Integer = 0
        Public Property Format As String = ""
    End Class
#End Region

#Region " Legend "
    Public Class Legend
        Implements INamedPart

        Public Property Name As String = "Default" Implements INamedPart.Name
        Public Property Enabled As Boolean = True
        Public Property BackColor As Color = Color.White
        Public Property BorderColor As Color = Color.Black
        Public Property ShadowOffset As Integer = 0
    End Class
#End Region

#Region " Series "
    ''' <summary>A column series: DataBind fills its points from the chart's DataSource, ValueMemberX naming the
    ''' category column and ValueMembersY the value column.</summary>
    Public Class Series
        Implements INamedPart

        Public Property Name As String = "" Implements INamedPart.Name
        Public Property LegendText As String = ""
        Public Property ValueMemberX As String = ""
        Public Property ValueMembersY As String = ""
        Public Property ShowLabelAsValue As Boolean = False
        Public Property Font As Font = New Font("Tahoma", 8.0!)
        Public Property LabelFormat As String = ""
        Public ReadOnly Property SmartLabels As New SmartLabelsStyle
        Public Property BorderColor As Color = Color.Empty
        Public Property PaletteCustomColors As Color() = New Color() {}
        Public Property ShadowOffset As Integer = 0

        ''' <summary>The bound points: the category text and its value (Nothing for an empty value).</summary>
        Friend ReadOnly Points As New List(Of KeyValuePair(Of String, Double?))
    End Class

    Public Class SmartLabelsStyle
        ''' <summary>Labels that would overlap the one before are left out.</summary>
        Public Property Enabled As Boolean = False
    End Class
#End Region

#Region " Border skin and toolbar "
    Public Class BorderSkin
        Public Property FrameBackColor As Color = Color.Gray
        Public Property FrameBackGradientEndColor As Color = Color.Gray
        Public Property PageColor As Color = Color.White
        Public Property SkinStyle As BorderSkinStyle = BorderSkinStyle.None
    End Class

    Public Class ChartUI
        Public ReadOnly Property Toolbar As New ChartToolbar
    End Class

    ''' <summary>The chart's toolbar settings; the stand-in keeps them and shows no toolbar.</summary>
    Public Class ChartToolbar
        Public Property Enabled As Boolean = False
        Public Property BorderColor As Color = Color.Black
        Public ReadOnly Property BorderSkin As New BorderSkin
    End Class
#End Region

End Namespace
