''' <summary>
''' Layout direction, horizontal or vertical, each also available in reversed form.
''' </summary>
Public Enum Orientation
    Horizontal
    Vertical
    HorizontalReversed
    VerticalReversed

End Enum
