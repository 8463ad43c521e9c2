Public Enum S7Types
    ''' <summary>
    ''' Leading underscores keep names like _Byte and _Char clear of VB keywords.
    ''' </summary>
    _unknown = 0
    _Bit = 1
    _Byte = 2
    _Char = 3
    _Word = 4
    _Int = 5
    _DWord = 6
    _DInt = 7
    _Real = 8
    _Counter = 9
    _Time = 10
    _S5Time = 11

End Enum
