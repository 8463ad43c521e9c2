' Contract for building custom-trigger macro metadata. Callers set the config ID, the trigger, and
' the value target and source data configurations, each by name or by clsDataKonfig object. The
' Generate and TryGenerate members then produce the metadata as an object, a string or full macro
' code.
Imports SiMon_Classes.clsDataKonfig

Public Interface ICustomTriggerMacroMetaDataGenerator

    Sub UpdateMacroConfigID(id As String)
    Sub UpdateMacroConfigID(id As Guid)

    Sub SetTrigger(dksname As String)
    Sub SetTrigger(dk As clsDataKonfig)

    Sub SetValueTargetDataKonfig(dksname As String)
    Sub SetValueTargetDataKonfig(dk As clsDataKonfig)

    Sub SetValueSourceDataKonfig(dksname As String, Optional isTrigger As Boolean = True)
    Sub SetValueSourceDataKonfig(dk As clsDataKonfig, Optional isTrigger As Boolean = True)

    Function GenerateMacroMetaDataString() As String
    Function GenerateMacroMetaData() As clsMacroMetaData
    Function TryGenerateFullMacroCode(ByRef output As String) As Boolean

End Interface
