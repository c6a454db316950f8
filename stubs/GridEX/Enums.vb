' Stands in for Janus GridEX: the enumerations that the forms' designers and code set (only the members they name,
' plus the plain default where a property starts at "none").
Namespace Janus.Windows.GridEX

    Public Enum InheritableBoolean
        [Default] = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum TriState
        Empty = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum RowCheckState
        Unchecked = 0
        Checked = 1
    End Enum

    Public Enum ConditionOperator
        Equal = 0
    End Enum

    Public Enum SelectionMode
        One = 0
        MultipleSelection = 1
    End Enum

    Public Enum CellToolTip
        [False] = 0
        Show = 1
        ShowOnlyWhenNeeded = 2
        KeyCell = 3
        ColumnValue = 4
    End Enum

    Public Enum GridLineStyle
        Solid = 0
        Dashed = 1
    End Enum

    Public Enum GridLines
        [Default] = 0
        Horizontal = 1
    End Enum

    Public Enum GroupMode
        Disabled = 0
        Collapsed = 1
    End Enum

    Public Enum GroupTotals
        Automatic = 0
        Always = 1
        ExpandedGroups = 2
        ExpandedOnly = 3
    End Enum

    Public Enum HideSelection
        Highlight = 0
        HighlightInactive = 1
    End Enum

    Public Enum RowHeaderContent
        RowPosition = 0
        Both = 1
        CurrentRowPointer = 2
    End Enum

    Public Enum TabKeyBehavior
        ControlNavigation = 0
        NextCell = 1
    End Enum

    Public Enum TotalRowPosition
        BottomFixed = 0
        BottomOfTable = 1
    End Enum

    Public Enum VisualStyle
        Office2007 = 0
        OutlookExpress = 1
    End Enum

    Public Enum Office2007ColorScheme
        Black = 0
    End Enum

    Public Enum ColumnBoundMode
        Bound = 0
    End Enum

    Public Enum ButtonStyle
        NoButton = 0
        EllipsisButton = 1
    End Enum

    Public Enum CellButtonDisplayMode
        MouseOver = 0
    End Enum

    Public Enum AggregateFunction
        None = 0
        Sum = 1
    End Enum

End Namespace
