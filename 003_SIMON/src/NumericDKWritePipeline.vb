' Specializes the base write pipeline for numeric configurations, using the same step order as the
' integer pipeline. The value is read from InputValueNumeric, kept through lastvaluenumeric as a
' Double, and the finished list is stored in WriteCheckList_Numeric.
Imports SiMon_Classes

Public Class NumericDKWritePipeline
    Inherits DKWritePipeline

    Public Sub New(serviceManager As IDKWritePipelineServiceManager)
        MyBase.New(serviceManager)
    End Sub

    ''' <summary>
    ''' The filters come first, then the websocket push and the only-on-change check, then the
    ''' database write, the silent cache update and the trigger, in that order.
    ''' </summary>
    Protected Friend Overrides Sub AddWriteActions(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
        AddCheckIgnoreValueDelegate(dk, writeList)
        AddCheckMinMaxValuesDelegate(dk, writeList)
        AddCheckValueChangeRangeDelegate(dk, writeList)

        AddTimePeriodDelegates(dk, writeList)

        AddCheckDateForOldDateDelegate(dk, writeList)

        AddCheckForIsNothingDelegate(dk, writeList)

        AddPushToWebsocketDelegate(dk, writeList)

        AddCheckForOnlyOnChangeDelegate(dk, writeList)

        AddWriteValueToDBDelegate(dk, writeList)
        AddSetCacheValueWithoutTriggerDelegate(dk, writeList)
        AddTriggerDelegate(dk, writeList)
    End Sub

    Protected Friend Overrides Sub TriggerLastValue(dk As clsDataKonfig)
        dk.lastvaluenumeric(True, Nothing) = Nothing
    End Sub

    Protected Friend Overrides Sub SetLastValueWithoutTrigger(dk As clsDataKonfig, Input As clsWriteAction_Input)
        ' Stores the value as Double with the arguments False and 1, whereas TriggerLastValue
        ' passes True and Nothing.
        dk.lastvaluenumeric(False, 1) = CType(GetInputValue(Input), Double)
    End Sub

    Protected Friend Overrides Sub SetPipelineActions(dk As clsDataKonfig, actions As List(Of clsDataKonfig.DelegateCheckNoType))
        dk.WriteCheckList_Numeric = actions
    End Sub

    Protected Friend Overrides Function GetInputValue(Input As clsWriteAction_Input) As Object
        Return Input.InputValueNumeric
    End Function

    Protected Friend Overrides Function GetDKValue(dk As clsDataKonfig) As Object
        Return dk.lastvaluenumeric(True, 1)
    End Function

    ''' <summary>
    ''' Returns False when the input equals an ignore-list entry, and also when an exception occurs,
    ''' which is logged first.
    ''' </summary>
    Protected Friend Overrides Function CheckIgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each StrItem In myDK.m_IgnoreValuesList
                Dim IgnoreDbl As Double

                ' Double.TryParse uses the current culture, so whether "2.5" or "2,5" parses
                ' depends on the machine settings. Entries that fail to parse are skipped.
                If Double.TryParse(StrItem, IgnoreDbl) Then
                    ' The comparison is exact Double equality: an input of 0.30000000000000004 is
                    ' not caught by the entry "0.3".
                    If Input.InputValueNumeric = IgnoreDbl Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function
End Class
