' Declares turning one clsDataKonfig into write actions.
Imports SiMon_Classes

Public Interface IDKWritePipeline
    Sub GenerateWriteActions(dk As clsDataKonfig)
End Interface
