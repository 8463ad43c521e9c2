' Specializes the base write pipeline for integer configurations. It sets the order of the checks
' and actions the base class builds and supplies the typed accessors those steps use. Input comes
' from InputValueIntBool and is kept through lastvalueint, and the finished list is stored in
' WriteCheckList_Integer.
Imports SiMon_Classes

Public Class IntegerDKWritePipeline
    Inherits DKWritePipeline

    Public Sub New(serviceManager As IDKWritePipelineServiceManager)
        MyBase.New(serviceManager)
    End Sub

    ''' <summary>
    ''' The filters run first (ignore list, min/max, change range, time periods, old date, nothing).
    ''' The websocket push follows, then the only-on-change check, and after it the database write,
    ''' the silent cache update and the trigger.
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
        dk.lastvalueint(True, Nothing) = Nothing
    End Sub

    Protected Friend Overrides Sub SetLastValueWithoutTrigger(dk As clsDataKonfig, Input As clsWriteAction_Input)
        ' Stores the value as Long with the arguments False and 1, whereas TriggerLastValue passes
        ' True and Nothing.
        dk.lastvalueint(False, 1) = CType(GetInputValue(Input), Long)
    End Sub

    Protected Friend Overrides Sub SetPipelineActions(dk As clsDataKonfig, actions As List(Of clsDataKonfig.DelegateCheckNoType))
        dk.WriteCheckList_Integer = actions
    End Sub

    Protected Friend Overrides Function GetInputValue(Input As clsWriteAction_Input) As Object
        Return Input.InputValueIntBool
    End Function

    Protected Friend Overrides Function GetDKValue(dk As clsDataKonfig) As Object
        Return dk.lastvalueint(True, 1)
    End Function

    ''' <summary>
    ''' Returning False rejects the input. An exception is logged and also counts as a rejection.
    ''' </summary>
    Protected Friend Overrides Function CheckIgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            For Each StrItem In myDK.m_IgnoreValuesList
                Dim IgnoreInt As Integer
                ' Entries that do not parse as Integer are skipped. With the list "5", "x",
                ' "3000000000", an input of 5 is rejected, while 3000000000 never matches because
                ' that entry fails Integer.TryParse.
                If Integer.TryParse(StrItem, IgnoreInt) Then
                    If Input.InputValueIntBool = IgnoreInt Then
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
