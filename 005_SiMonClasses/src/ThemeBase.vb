''' <summary>
''' Base colour scheme of a theme: dark or light.
''' </summary>
Public Enum ThemeBase
    Dark
    Light

End Enum
