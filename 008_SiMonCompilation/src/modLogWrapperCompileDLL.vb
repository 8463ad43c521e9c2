' Logs for the compile library under a fixed system name. Every LogError or LogInfo call goes to
' the push logger and is then passed on as a HostLoggingItem to an info callback. Both the logger
' and the callback start with placeholders until InitialiseLogger and InitInfoLoggingCallback
' replace them.
Imports System.Reflection
Imports SiMon_Classes

Public Module modLogWrapperCompileDLL
    Private Const _LoggingSystem As String = "Compile_DLL"
    ''' <summary>
    ''' This default logger has no push action and no push check. Call InitialiseLogger to attach
    ''' them.
    ''' </summary>
    Private _LogWrapper As New clsPushLogger(_LoggingSystem, Nothing, Nothing, True, True, False)
    ''' <summary>
    ''' The default callback is a no-op, so forwarding does nothing until a real callback is set.
    ''' </summary>
    Private _InfoCallback As Action(Of SiMon_Classes.HostLoggingItem) = Sub(message)
                                                                        End Sub

    Public Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        _LogWrapper = New clsPushLogger(_LoggingSystem, pushAction, canPushFunc, logConsole, logFile, False)
    End Sub

    Public Sub InitInfoLoggingCallback(infoCallback As Action(Of SiMon_Classes.HostLoggingItem))
        ' Passing Nothing keeps the current callback instead of clearing it.
        If infoCallback IsNot Nothing Then
            _InfoCallback = infoCallback
        End If
    End Sub

    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = True)
        _LogWrapper.LogError(ex, pushToClients)
        ' Errors go to the callback as well, stamped with the local time.
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, ex, Date.Now))
    End Sub

    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = True)
        _LogWrapper.LogInfo(info, pushToClients)
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, Date.Now, False))
    End Sub
End Module
