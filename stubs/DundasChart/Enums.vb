' Stands in for the Dundas chart: the enumerations that the form's designer sets (only the members it names, plus the
' plain default).
Namespace Dundas.Charting.WinControl

    Public Enum GradientType
        None = 0
        DiagonalLeft = 1
    End Enum

    Public Enum ChartDashStyle
        NotSet = 0
        Solid = 1
    End Enum

    Public Enum BorderSkinStyle
        None = 0
        Emboss = 1
    End Enum

    Public Enum ChartColorPalette
        None = 0
        Random = 1
    End Enum

End Namespace
