''' <summary>
''' Whitespace kind: space, tab or custom.
''' </summary>
Public Enum WhitespaceType
    Space
    Tab
    Custom
End Enum
