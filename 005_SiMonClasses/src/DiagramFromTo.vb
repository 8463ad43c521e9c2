''' <summary>
''' Selects one end of a diagram range: the start or the end.
''' </summary>
Public Enum DiagramFromTo
    From
    [To]

End Enum
