''' <summary>
''' Categories of macro toolbox helpers, explicitly numbered from zero.
''' </summary>
Public Enum MacroToolboxHelperCategory
    Datakonfig = 0
    Exports = 1
    UDP = 2
    Logging = 3
    Solar = 4
    LoadProfiles = 5
    TriggerDKs = 6
    MacroName = 7
    DBW = 8

End Enum
