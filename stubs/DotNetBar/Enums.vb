' Stands in for DevComponents DotNetBar: the enumerations that the forms' designer code sets.

Namespace DevComponents.DotNetBar

#Region " Styles "
    ''' <summary>
    ''' Only Office2007 is declared here; the library's enumeration has further styles, such as
    ''' Office2003 and VS2005.
    ''' </summary>
    Public Enum eDotNetBarStyle
        Office2007 = 4
    End Enum

    Public Enum eColorSchemePart
        None = 0
        BarDockedBorder
        ItemBackground
        ItemBackground2
        ItemBorder
        ItemText
        PanelBackground
        PanelBackground2
        PanelBorder
        PanelText
    End Enum

    Public Enum eBorderType
        None = 0
        SingleLine = 1
    End Enum

    <Flags()> _
    Public Enum eBorderSide
        None = 0
        Left = 1
        Right = 2
        Top = 4
        Bottom = 8
        All = Left Or Right Or Top Or Bottom
    End Enum

    Public Enum eButtonColor
        Flat = 0
        Blue = 1
        BlueWithBackground = 2
        OrangeWithBackground = 3
        Office2007WithBackground = 4
    End Enum

    Public Enum eTabStripStyle
        VS2005 = 3
        Office2007Document = 9
    End Enum

    Public Enum eTabLayoutType
        FixedWithNavigationBox = 3
    End Enum
#End Region

#Region " Bars and items "
    Public Enum eDockSide
        None = 0
        Top = 3
        Document = 5
    End Enum

    Public Enum eButtonImageListSelection
        NotSet = -1
    End Enum

    Public Enum eMenuVisibility
        VisibleAlways = 0
    End Enum

    ''' <summary>Shortcut keys; each value is the WinForms Keys value of the same key chord.</summary>
    Public Enum eShortcut
        F1 = System.Windows.Forms.Keys.F1
        Del = System.Windows.Forms.Keys.Delete
        Ins = System.Windows.Forms.Keys.Insert
        CtrlA = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A
        CtrlC = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C
        CtrlV = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V
        CtrlX = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X
        CtrlY = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y
        CtrlZ = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z
    End Enum

    Public Enum eOrientation
        Horizontal = 0
    End Enum

    Public Enum eLayoutType
        Toolbar = 0
        DockContainer = 1
    End Enum

    ''' <summary>
    ''' Left and Right only; the library's eImagePosition also has Top and Bottom.
    ''' </summary>
    Public Enum eImagePosition
        Left = 0
        Right = 1
    End Enum

    Public Enum eGrabHandleStyle
        None = 0
        Caption = 1
        ResizeHandle = 2
    End Enum
#End Region

End Namespace
