''' <summary>
''' Generic parser layer that returns metadata of type T in full, empty, or through a Try call, on
''' top of the non-generic base below.
''' </summary>
Public Interface IMetaDataParserBase(Of T)
    Inherits IMetaDataParserBase

    Function GetFullMetaData() As T
    Function GetEmptyMetaData() As T
    Function TryGetFullMetaData(ByRef result As T) As Boolean

End Interface
Public Interface IMetaDataParserBase

    Sub ParseData()
    Function DoesTriggerDKExists() As Boolean
    Function HasMetaData() As Boolean
    ''' <summary>
    ''' Returns the format verdict and passes a line number back through foundInLine.
    ''' </summary>
    Function IsMetaDataInCorrectFormat(ByRef foundInLine As Integer) As Boolean
    Function HasValidMetaData() As Boolean
    Function GetSName() As String
    Function GetMacroCode() As String
    Function GetMacroCodeLines() As String()

End Interface
