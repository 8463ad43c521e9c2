''' <summary>
''' Builds formula metadata for a config ID as an object, a string, or full code.
''' </summary>
Public Interface IFormulaMetaDataGenerator
    Sub UpdateFormulaConfigID(id As String)
    Function GenerateFormulaMetaDataString() As String
    Function GenerateFormulaMetaData() As clsFormulaMetaData
    Function TryGenerateFullFormulaCode(ByRef output As String) As Boolean

End Interface
