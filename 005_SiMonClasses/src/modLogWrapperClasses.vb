' Routes this library's log calls through one shared clsPushLogger and an optional info callback.
' At load, the logger has no push action and no push check. InitialiseLogger replaces it with one
' that can push to clients, so log calls made before that point only reach the console and file
' targets. LogError and LogInfo first write through the logger, then pass a HostLoggingItem to the
' callback.
Imports SiMon_Logging

Public Module modLogWrapperClasses

#Region "Private constants and fields"

    Private Const _SystemName = "SiMonClasses"

#End Region

#Region "Events"

    ''' <summary>
    ''' Starts as an empty lambda rather than Nothing, so LogError and LogInfo can call it before
    ''' any callback is registered.
    ''' </summary>
    Private _InfoCallback As Action(Of HostLoggingItem) = Sub(message As HostLoggingItem)

                                                          End Sub

#End Region

#Region "Private fields for logging"

    ''' <summary>
    ''' Default logger with push action and push check both Nothing, console and file output on; it
    ''' stays in use until InitialiseLogger replaces it.
    ''' </summary>
    Private _LogWrapper As _
        New clsPushLogger(_SystemName,
                          Nothing,
                          Nothing,
                          True,
                          True,
                          False)

#End Region

#Region "Logging"

    ''' <summary>
    ''' Builds a whole new logger rather than changing the existing one, so any state held by the
    ''' previous logger is dropped.
    ''' </summary>
    Public Sub InitialiseLogger(pushAction As Action(Of String),
                                canPushFunc As Func(Of Boolean),
                                Optional logConsole As Boolean = True,
                                Optional logFile As Boolean = True)

        _LogWrapper = New clsPushLogger(_SystemName,
                          pushAction,
                          canPushFunc,
                          logConsole,
                          logFile,
                          False)
    End Sub

    Public Sub InitInfoLoggingCallback(infoCallback As Action(Of HostLoggingItem))

        ' Passing Nothing leaves the previously registered callback in place, so the callback
        ' cannot be cleared through this method.
        If infoCallback IsNot Nothing Then

            _InfoCallback = infoCallback

        End If

    End Sub

    Friend Sub LogError(ex As Exception, Optional pushToClients As Boolean = True)

        _LogWrapper.LogError(ex, pushToClients)

        ' The callback runs after the logger, and it runs whether or not pushToClients is set,
        ' each time stamped with the local time.
        _InfoCallback?.Invoke(New HostLoggingItem(_SystemName, ex, DateTime.Now))

    End Sub

    Friend Sub LogInfo(info As String, Optional pushToClients As Boolean = True)

        _LogWrapper.LogInfo(info, pushToClients)

        _InfoCallback?.Invoke(New HostLoggingItem(_SystemName, info, DateTime.Now, False))

    End Sub

#End Region

End Module
