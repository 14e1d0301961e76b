' Friend enumerations for chart alignment, axis kinds, bar base and bar grouping. Every member has
' an explicit Integer value starting at 0, so stored or passed numbers map to fixed members, and
' renumbering would change what those numbers mean.
Namespace SyvoNia

    Friend Enum AlignH As Integer
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Friend Enum AlignP As Integer
        Inside = 0
        Center = 1
        Outside = 2
    End Enum

    Friend Enum AlignV As Integer
        Top = 0
        Center = 1
        Bottom = 2
    End Enum

    Friend Enum AxisType As Integer
        Linear = 0
        Log = 1
        [Date] = 2
        Text = 3
        Ordinal = 4
        DateAsOrdinal = 5
        LinearAsOrdinal = 6
        Exponent = 7
    End Enum

    Friend Enum BarBase As Integer
        X = 0
        X2 = 1
        Y = 2
        Y2 = 3
    End Enum

    Friend Enum BarType As Integer
        Cluster = 0
        Overlay = 1
        SortedOverlay = 2
        Stack = 3
        PercentStack = 4
    End Enum

End Namespace
