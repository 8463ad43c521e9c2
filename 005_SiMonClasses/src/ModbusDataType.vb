Public Enum ModbusDataType
    ''' <summary>
    ''' Bool is the zero value, so an unset data type reads Bool.
    ''' </summary>
    Bool
    UInt16
    Int16
    UInt32
    Int32
    [Float]
    ASCII
    UInt64
    Int64
    Float64
    ''' <summary>Bools packed into registers (not coils).</summary>
    BoolCoded

End Enum
