' Stores string-valued readings through a write pipeline whose base class uses the delegate list
' built here. AddWriteActions appends the checks and writes in a fixed order, and
' SetPipelineActions hands the finished list to the data configuration. The remaining overrides
' read and write the text last-value slot using the input's string value.
Imports SiMon_Classes

Public Class BlobDKWritePipeline
    Inherits DKWritePipeline

    Public Sub New(ByVal serviceManager As IDKWritePipelineServiceManager)
        MyBase.New(serviceManager)
    End Sub

    ''' <summary>
    ''' Delegates are appended in this order, starting with the ignore-value check, which the
    ''' Boolean pipeline does not add.
    ''' </summary>
    Protected Friend Overrides Sub AddWriteActions(ByVal dk As clsDataKonfig, ByVal writeList As List(Of clsDataKonfig.DelegateCheckNoType))
        AddCheckIgnoreValueDelegate(dk, writeList)
        AddTimePeriodDelegates(dk, writeList)
        AddCheckDateForOldDateDelegate(dk, writeList)
        AddCheckForIsNothingDelegate(dk, writeList)
        AddPushToWebsocketDelegate(dk, writeList)
        AddCheckForOnlyOnChangeDelegate(dk, writeList)
        AddWriteValueToDBDelegate(dk, writeList)
        AddSetCacheValueWithoutTriggerDelegate(dk, writeList)
        AddTriggerDelegate(dk, writeList)
    End Sub

    Protected Friend Overrides Sub TriggerLastValue(ByVal dk As clsDataKonfig)
        ' Passes True and Nothing to the indexed property and assigns Nothing, unlike the update
        ' below, which passes False and index 1.
        dk.lastvaluetext(True, Nothing) = Nothing
    End Sub
    Protected Friend Overrides Sub SetLastValueWithoutTrigger(ByVal dk As clsDataKonfig, ByVal Input As clsWriteAction_Input)
        dk.lastvaluetext(False, 1) = CStr(GetInputValue(Input))
    End Sub

    Protected Friend Overrides Sub SetPipelineActions(ByVal dk As clsDataKonfig, ByVal actions As List(Of clsDataKonfig.DelegateCheckNoType))
        dk.WriteCheckList_Blob = actions
    End Sub

    Protected Friend Overrides Function GetInputValue(ByVal Input As clsWriteAction_Input)
        Return Input.InputValueString
    End Function
    Protected Friend Overrides Function GetDKValue(ByVal dk As clsDataKonfig)
        Return dk.lastvaluetext(True, 1)
    End Function
End Class
