''' <summary>
''' Modbus function kinds; the write members use the standard Modbus function codes 5, 6, 15 and 16.
''' </summary>
Public Enum ModbusFunctionType
    Coil = 0
    DiscreteInput = 1
    InputRegister = 2
    HoldingRegister = 3
    ExtendedRegister = 4
    WriteSingleCoil = 5
    WriteSingleRegister = 6
    WriteMultipleCoils = 15
    WriteMultipleRegister = 16


End Enum
