''' <summary>
''' Direction of an IO element, with Undefined as the zero default.
''' </summary>
Public Enum IOElementType
    Undefined
    Input
    Output

End Enum
