''' <summary>
''' Settings file format, with unknown as the zero default.
''' </summary>
Public Enum IniType
    unknown
    ini
    json
End Enum
