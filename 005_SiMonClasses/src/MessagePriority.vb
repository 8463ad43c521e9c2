''' <summary>
''' Message priority levels, explicitly numbered from zero to five.
''' </summary>
Public Enum MessagePriority
    [Default] = 0
    Important = 1
    Success = 2
    Warning = 3
    [Error] = 4
    Trace = 5

End Enum
