''' <summary>
''' Specialises the generic metadata parser for formulas, so parsing a metadata string returns
''' clsFormulaMetaData.
''' </summary>
Public Interface IFormulaMetaDataParser
    Inherits IMetaDataParserBase(Of clsFormulaMetaData)

    Overloads Function ParseMetaCodeToMetaData(metastring As String) As clsFormulaMetaData

End Interface
