' Stores date-time readings through the shared write pipeline, with the longest delegate list in
' this set. Ignore-value, min/max and change-range checks are appended ahead of the common steps.
' These three checks are overridden here to work on DateTime inputs: ignore entries are parsed as
' dates, and the configured numeric limits are treated as tick counts. Each check returns False to
' reject the input, and it logs and rejects on any exception.
Imports SiMon_Classes

Public Class DateTimeDKWritePipeline
    Inherits DKWritePipeline

    Public Sub New(ByVal serviceManager As IDKWritePipelineServiceManager)
        MyBase.New(serviceManager)
    End Sub

    Protected Friend Overrides Sub AddWriteActions(ByVal dk As clsDataKonfig, ByVal writeList As List(Of clsDataKonfig.DelegateCheckNoType))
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

    Protected Friend Overrides Sub TriggerLastValue(ByVal dk As clsDataKonfig)
        dk.lastvaluedatetime(True, Nothing) = Nothing
    End Sub
    Protected Friend Overrides Sub SetLastValueWithoutTrigger(ByVal dk As clsDataKonfig, ByVal Input As clsWriteAction_Input)
        dk.lastvaluedatetime(False, 1) = CDate(GetInputValue(Input))
    End Sub

    Protected Friend Overrides Sub SetPipelineActions(ByVal dk As clsDataKonfig, ByVal actions As List(Of clsDataKonfig.DelegateCheckNoType))
        dk.WriteCheckList_DateTime = actions
    End Sub

    Protected Friend Overrides Function GetInputValue(ByVal Input As clsWriteAction_Input)
        Return Input.InputValueDateTime
    End Function
    Protected Friend Overrides Function GetDKValue(ByVal dk As clsDataKonfig)
        Return dk.lastvaluedatetime(True, 1)
    End Function

    Protected Friend Overrides Function CheckIgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Each configured entry is parsed as a date using the current culture. Entries that
            ' fail to parse are skipped instead of raising errors, so an empty list, or one with
            ' no valid dates, lets every input through.
            For Each item As String In myDK.m_IgnoreValuesList
                Dim value As Date
                If Date.TryParse(item, value) Then
                    ' Ignore values
                    If Date.Compare(Input.InputValueDateTime, value) = 0 Then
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

    ''' <summary>
    ''' minValue and maxValue are compared with the input's Ticks, so they must be configured as
    ''' tick counts, at 10,000,000 per second. Both bounds are inclusive, so an input exactly at
    ''' maxValue passes.
    ''' </summary>
    Protected Friend Overrides Function CheckMinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            'minValue maxValue valueChangeRange valueChangeTimeRange analogHysterese
            'check Datetime values
            ' Check min/max value
            If Input.InputValueDateTime.Ticks > (myDK.maxValue) OrElse
                                Input.InputValueDateTime.Ticks < (myDK.minValue) Then
                Return False
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The limit applies only when valueChangeTimeRange is positive and the input date falls within
    ''' that many seconds after the last update. Otherwise the input passes.
    ''' </summary>
    Protected Friend Overrides Function CheckValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        Try
            ' Check value change limits
            If CDbl(myDK.valueChangeTimeRange) > 0 Then
                ' Example: valueChangeTimeRange is 60 and the last update was at time T. An input
                ' dated T plus 30 seconds is inside the window. If it differs from the stored date
                ' by 2 seconds, the difference is 20,000,000 ticks, which is rejected when
                ' valueChangeRange is 20,000,000 or less.
                If Input.InputDate <= myDK.lastvalueupdate(True, 1).AddSeconds(myDK.valueChangeTimeRange) Then
                    Dim differenceValue As Double = -1
                    ' The difference is taken in ticks and made absolute, so a backward jump is
                    ' limited the same way as a forward jump.
                    differenceValue = Math.Abs((myDK.lastvaluedatetime(True, 1) - Input.InputValueDateTime).Ticks)
                    ' A difference exactly equal to valueChangeRange is already rejected.
                    If Not differenceValue = -1 AndAlso differenceValue >= myDK.valueChangeRange Then
                        Return False
                    End If
                End If
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try

        Return True
    End Function
End Class
