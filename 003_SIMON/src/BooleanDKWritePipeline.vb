' Stores integer-encoded Boolean readings through the shared write pipeline. Its delegate list is
' the text pipeline's list without the ignore-value check. CheckForIsNothing is overridden to
' collapse every non-zero input to 1, and its delegate is appended ahead of the on-change,
' database and cache steps. As a result, values compared with GetDKValue or stored with CInt are 0
' or 1 whenever that check has run on the input.
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework

Public Class BooleanDKWritePipeline
    Inherits DKWritePipeline

    Public Sub New(ByVal serviceManager As IDKWritePipelineServiceManager)
        MyBase.New(serviceManager)
    End Sub

    ''' <summary>
    ''' No ignore-value, min/max or change-range checks are added for Boolean points, so the list
    ''' starts with the time-period delegates.
    ''' </summary>
    Protected Friend Overrides Sub AddWriteActions(ByVal dk As clsDataKonfig, ByVal writeList As List(Of clsDataKonfig.DelegateCheckNoType))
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
        dk.lastvaluebool(True, Nothing) = Nothing
    End Sub
    Protected Friend Overrides Sub SetLastValueWithoutTrigger(ByVal dk As clsDataKonfig, ByVal Input As clsWriteAction_Input)
        dk.lastvaluebool(False, 1) = CInt(GetInputValue(Input))
    End Sub

    Protected Friend Overrides Sub SetPipelineActions(ByVal dk As clsDataKonfig, ByVal actions As List(Of clsDataKonfig.DelegateCheckNoType))
        dk.WriteCheckList_Bool = actions
    End Sub

    Protected Friend Overrides Function GetInputValue(ByVal Input As clsWriteAction_Input)
        Return Input.InputValueIntBool
    End Function
    Protected Friend Overrides Function GetDKValue(ByVal dk As clsDataKonfig)
        Return dk.lastvaluebool(True, 1)
    End Function

    ''' <summary>
    ''' Returns False for a missing value and otherwise rewrites any non-zero value to 1 on the
    ''' input object itself. For example, 5 or -1 become 1, and 0 is left as 0.
    ''' </summary>
    Protected Friend Overrides Function CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            If IsNothing(Input.InputValueIntBool) Then
                Return False
            ElseIf Not Input.InputValueIntBool = 0 Then
                Input.InputValueIntBool = 1
            End If
        Catch ex As Exception
            ' Any exception is logged and handled like a missing value, returning False instead of
            ' letting an unnormalised value continue.
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function
End Class
