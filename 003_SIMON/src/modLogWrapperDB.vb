' Sends DB-side log messages to a push logger and to an optional info callback. While startup
' recording is on, it also collects the messages flagged for startup. Until InitialiseLogger runs,
' messages go to a default logger created with no push action. InitStartUpLogging turns collection
' on, and GetStartupLogs hands the collected entries over once and turns collection off again.
Imports SiMon_Classes
Public Module modLogWrapperDB
    Private Const _LoggingSystem As String = "SiMonDB"
    Private _CanStoreStartupInfo As Boolean = False
    Private ReadOnly _StartUpInformationCollection As List(Of clsHostLogMessage) = New List(Of clsHostLogMessage)
    ''' <summary>
    ''' Default logger built with Nothing for the push action and the can-push check;
    ''' InitialiseLogger replaces it.
    ''' </summary>
    Private _LogWrapper As clsPushLogger = New clsPushLogger(_LoggingSystem, Nothing, Nothing)
    ''' <summary>
    ''' A no-op default, so logging works before any callback is registered.
    ''' </summary>
    Private _InfoCallback As Action(Of HostLoggingItem) = Sub(message)
                                                          End Sub

    Public Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        _LogWrapper = New clsPushLogger(_LoggingSystem, pushAction, canPushFunc, logConsole, logFile)
    End Sub

    Public Sub InitInfoLoggingCallback(infoCallback As Action(Of HostLoggingItem))
        ' Nothing is ignored, so the previous callback stays in place.
        If infoCallback Is Nothing Then Return

        _InfoCallback = infoCallback
    End Sub


    Public Sub InitStartUpLogging()
        _CanStoreStartupInfo = True
    End Sub
    Public Sub LogError(message As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(message, pushToClients)
        ' Stored only when the caller asks for it and collection is on; every entry is tagged
        ' "[DB]".
        If storeAsStartupInformation AndAlso _CanStoreStartupInfo Then
            _StartUpInformationCollection.Add(New clsHostLogMessage(message, Nothing, "[DB]"))
        End If
        ' The True argument marks string errors as errors for the callback.
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, message, Date.Now, True))
    End Sub
    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(ex, pushToClients)
        If storeAsStartupInformation AndAlso _CanStoreStartupInfo Then
            _StartUpInformationCollection.Add(New clsHostLogMessage(ex.ToString(), Nothing, "[DB]"))
        End If
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, ex, Date.Now))
    End Sub
    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogInfo(info, pushToClients)
        If storeAsStartupInformation AndAlso _CanStoreStartupInfo Then
            _StartUpInformationCollection.Add(New clsHostLogMessage(info, Nothing, "[DB]"))
        End If
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, Date.Now))
    End Sub
    ''' <summary>
    ''' Event-log messages are never stored as startup information.
    ''' </summary>
    Public Sub LogEventLog(info As String)
        _LogWrapper.LogEventLog(info)
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, Date.Now))
    End Sub

    Public Function GetStartupLogs() As List(Of clsHostLogMessage)
        ' Collection is switched off first, so messages logged after this call are no longer
        ' collected.
        _CanStoreStartupInfo = False
        Dim toReturn As New List(Of clsHostLogMessage)
        Try
            If _StartUpInformationCollection Is Nothing OrElse _StartUpInformationCollection.Count = 0 Then Return toReturn
            ' Copied and then cleared, so each entry is returned once and the returned list is
            ' independent of the internal collection.
            toReturn.AddRange(_StartUpInformationCollection)
            _StartUpInformationCollection.Clear()
        Catch ex As Exception
            'dont handle
        End Try
        Return toReturn
    End Function
End Module
