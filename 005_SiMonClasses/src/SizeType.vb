Public Enum SizeType
    ''' <summary>
    ''' Auto is the zero value and therefore the default.
    ''' </summary>
    Auto ' Adjusts proportionally alongside ColumnWidth
    Fixed ' ColumnWidth is fixed
End Enum
