Imports SiMon_Classes

Public Class StringDKWritePipeline
    Inherits DKWritePipeline

    Public Sub New(serviceManager As IDKWritePipelineServiceManager)
        MyBase.New(serviceManager)
    End Sub

    ''' <summary>
    ''' Text values have no min/max or change-range checks. Otherwise the order matches the numeric
    ''' pipelines.
    ''' </summary>
    Protected Friend Overrides Sub AddWriteActions(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
        ' The text pipeline adds the same steps as the numeric pipelines, minus the range checks;
        ' each Add call passes the same writeList, so the steps are added to it in call order.
        AddCheckIgnoreValueDelegate(dk, writeList)

        AddTimePeriodDelegates(dk, writeList)
        AddCheckDateForOldDateDelegate(dk, writeList)
        AddCheckForIsNothingDelegate(dk, writeList)

        ' The websocket push is added before the only-on-change check, and the DB write, cache
        ' update and trigger come after it.
        AddPushToWebsocketDelegate(dk, writeList)
        AddCheckForOnlyOnChangeDelegate(dk, writeList)
        AddWriteValueToDBDelegate(dk, writeList)
        AddSetCacheValueWithoutTriggerDelegate(dk, writeList)
        AddTriggerDelegate(dk, writeList)
    End Sub

    Protected Friend Overrides Sub TriggerLastValue(dk As clsDataKonfig)
        ' Sets lastvaluetext to Nothing with the flag True and no index, while
        ' SetLastValueWithoutTrigger passes False and 1.
        dk.lastvaluetext(True, Nothing) = Nothing
    End Sub

    Protected Friend Overrides Sub SetLastValueWithoutTrigger(dk As clsDataKonfig, Input As clsWriteAction_Input)
        ' Stores the value from GetInputValue at index 1 with the flag False; CType turns a
        ' Nothing input into a Nothing string.
        dk.lastvaluetext(False, 1) = CType(GetInputValue(Input), String)
    End Sub

    Protected Friend Overrides Sub SetPipelineActions(dk As clsDataKonfig, actions As List(Of clsDataKonfig.DelegateCheckNoType))
        ' GetWriteActions returns WriteCheckList_String for DataKonfigTyp._String, so that is the
        ' list these actions are read back from.
        dk.WriteCheckList_String = actions
    End Sub

    ''' <summary>
    ''' There is no CheckIgnoreValues override here, so text values use the base class behaviour.
    ''' </summary>
    Protected Friend Overrides Function GetInputValue(Input As clsWriteAction_Input) As Object
        ' This pipeline reads only InputValueString from the input.
        Return Input.InputValueString
    End Function

    Protected Friend Overrides Function GetDKValue(dk As clsDataKonfig) As Object
        ' Reads index 1 with the flag True, the same index that SetLastValueWithoutTrigger writes.
        Return dk.lastvaluetext(True, 1)
    End Function
End Class
