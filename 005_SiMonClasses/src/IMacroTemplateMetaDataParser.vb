''' <summary>
''' Template metadata parser that also exposes the parsed input and output data configuration lists.
''' </summary>
Public Interface IMacroTemplateMetaDataParser
    Inherits IMetaDataParserBase(Of clsMacroTemplateMetaData)

    Overloads Function ParseMetaCodeToMetaData(metastring As String) As clsMacroTemplateMetaData

    Function GetInputDKs() As List(Of clsIODKMetaData)
    Function GetOutputDKs() As List(Of clsIODKMetaData)

End Interface
