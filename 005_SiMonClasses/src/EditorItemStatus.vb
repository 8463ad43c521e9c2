''' <summary>
''' States an editor item can be in, including a read-only state.
''' </summary>
Public Enum EditorItemStatus
    Idle
    Hovered
    Selected
    [ReadOnly]

End Enum
