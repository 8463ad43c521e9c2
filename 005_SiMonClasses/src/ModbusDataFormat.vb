''' <summary>
''' Modbus byte order, with ConfigDefault as the zero value.
''' </summary>
Public Enum ModbusDataFormat
    ConfigDefault = 0
    BigEndian = 1
    LittleEndian = 2

End Enum
