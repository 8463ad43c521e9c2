Public Enum MouseHandlingMode
    ''' <summary>
    ''' None is the zero value, so the default is no mouse handling.
    ''' </summary>
    None
    Panning
    Zooming
    DragZooming
End Enum
