''' <summary>
''' Kinds of value format a property can carry, such as IP or separated doubles.
''' </summary>
Public Enum FormatPropertyType
    IP
    DoubleCommaSeparatedValues
    DoubleSemicolonSeparatedValues
    KNXType

End Enum
