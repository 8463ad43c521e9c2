''' <summary>
''' Says whether a manual invocation targets a macro or a macrovorlage.
''' </summary>
Public Enum ManualMacroInvokeType
    macro
    macrovorlage

End Enum
