''' <summary>
''' Finds the triggers of a macro or macrovorlage, given the object itself or a name plus a
''' ManualMacroInvokeType that says which kind.
''' </summary>
Public Interface IMacroTriggerParserService
    Function HasTriggers(item As clsMacro) As Boolean
    Function HasTriggers(item As clsMacroVorlage) As Boolean
    Function GetTriggers(macroName As String, macroType As ManualMacroInvokeType) As List(Of String)
    Function GetTriggers(item As clsMacro) As List(Of String)
    Function GetTriggers(item As clsMacroVorlage) As List(Of String)
End Interface
