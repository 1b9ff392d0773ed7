''' <summary>
''' Match-quality levels in declared order, Best at 0 through NoFound at 4.
''' </summary>
Public Enum enumMatchingQuality
    Best
    BestUnknown
    BestByDevRevLev
    Poor
    NoFound
End Enum
