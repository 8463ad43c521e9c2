''' <summary>
''' Typ des Codes
''' </summary>
Public Enum CodeType
    ''' <summary>
    ''' Unknown is the zero value, so unset CodeType fields hold it.
    ''' </summary>
    Unknown
    CommonMacroCode
    Template
    Macro
    Rule
End Enum

''' <summary>
''' Aufzählung der Codebestandteile
''' </summary>
Public Enum enumMacroTextType
    unknown
    macroCode
    allgemeinerMacroCode
End Enum
