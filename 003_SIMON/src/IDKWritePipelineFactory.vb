' Generates write actions from one clsDataKonfig or from keyed clsDataKonfig pairs.
Imports SiMon_Classes

Public Interface IDKWritePipelineFactory
    Sub GenerateWriteActions(dk As clsDataKonfig)
    Sub GenerateWriteActions(input As IEnumerable(Of KeyValuePair(Of String, clsDataKonfig)))
End Interface
