''' <summary>
''' Says whether macro metadata describes a templated macro or a custom one.
''' </summary>
Public Enum MetaMacroType
    Templated
    CustomMacro

End Enum
