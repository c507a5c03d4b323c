''' <summary>
''' Breakdown detail levels, numbered from none at 0 to advanced at 2.
''' </summary>
Friend Enum dBreakdownType
    ADVANCED = 2
    STANDARD = 1
    NONE = 0
End Enum
