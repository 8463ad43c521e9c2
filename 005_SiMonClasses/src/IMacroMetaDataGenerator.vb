' Contract for building macro and macro-template metadata: set the config ID and input
' replacements, then generate either kind as an object, a string, or full code.
Imports SiMon_Classes.clsDataKonfig

Public Interface IMacroMetaDataGenerator

    Sub UpdateMacroConfigID(id As String)
    Sub UpdateMacroConfigID(id As Guid)

    ''' <summary>
    ''' replacementType defaults to DataKonfig, so a fixed value must pass
    ''' MetaValueInputType.FixValue.
    ''' </summary>
    Function AddOrUpdateInputReplacement(inputIdentifier As String, replacementValue As String, dataType As DataKonfigTyp, Optional replacementType As MetaValueInputType = MetaValueInputType.DataKonfig) As Boolean

    Function GenerateMacroTemplateMetaDataString() As String
    Function GenerateMacroTemplateMetaData() As clsMacroTemplateMetaData
    Function TryGenerateFullMacroTemplateCode(ByRef output As String) As Boolean

    Function GenerateMacroMetaDataString() As String
    Function GenerateMacroMetaData() As clsMacroMetaData
    Function TryGenerateFullMacroCode(ByRef output As String) As Boolean

End Interface
