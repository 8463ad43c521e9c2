''' <summary>
''' Macro metadata parser that also exposes the parsed replacements keyed by string, the macro type,
''' the trigger data configuration names and the template.
''' </summary>
Public Interface IMacroMetaDataParser
    Inherits IMetaDataParserBase(Of clsMacroMetaData)

    Overloads Function ParseMetaCodeToMetaData(metastring As String) As clsMacroMetaData

    Function GetReplaces() As Dictionary(Of String, clsMacroReplacesMetaData)
    Function GetMetaMacroType() As MetaMacroType
    Function GetMacroTriggerDKs() As List(Of String)
    Function GetMacroTemplate() As String

End Interface
