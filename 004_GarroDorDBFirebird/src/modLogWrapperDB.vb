' Provides logging for this assembly. Each call forwards to a clsPushLogger tagged with the
' subsystem name and also sends a HostLoggingItem to an optional callback. While collection is
' enabled, messages flagged as startup information are kept as well. InitialiseLogger replaces the
' default logger, InitStartUpLogging opens collection, and GetStartupLogs hands over the collected
' messages and closes collection. Startup-flagged messages logged after that are no longer stored.
Imports SiMon_Classes

Friend Module modLogWrapperDB
    Private Const _LoggingSystem As String = "SiMonDBFirebird"

    Private _CanStoreStartupInfo As Boolean = False
    Private ReadOnly _StartUpInformationCollection As List(Of clsHostLogMessage) = New List(Of clsHostLogMessage)

    ''' <summary>
    ''' Until InitialiseLogger runs, this logger has no push action or can-push check.
    ''' </summary>
    Private _LogWrapper As clsPushLogger = New clsPushLogger(_LoggingSystem, Nothing, Nothing, True, True, False)
    ''' <summary>
    ''' A no-op default lets logging calls invoke the callback before one is registered.
    ''' </summary>
    Private _InfoCallback As Action(Of HostLoggingItem) = Sub(message As HostLoggingItem)
                                                          End Sub

    Public Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        _LogWrapper = New clsPushLogger(_LoggingSystem, pushAction, canPushFunc, logConsole, logFile, False)
    End Sub

    Public Sub InitInfoLoggingCallback(infoCallback As Action(Of HostLoggingItem))
        ' Passing Nothing is ignored, so a registered callback cannot be cleared this way.
        If infoCallback Is Nothing Then Exit Sub
        _InfoCallback = infoCallback
    End Sub

    Public Sub InitStartUpLogging()
        _CanStoreStartupInfo = True
    End Sub
    Public Sub LogError(message As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(message, pushToClients)
        ' A message is stored only when the caller flags it and collection is still open.
        If storeAsStartupInformation AndAlso _CanStoreStartupInfo Then _StartUpInformationCollection.Add(New clsHostLogMessage(message, Nothing, "[DB]"))
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, message, DateTime.Now, True))
    End Sub

    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(ex, pushToClients)
        If storeAsStartupInformation AndAlso _CanStoreStartupInfo Then _StartUpInformationCollection.Add(New clsHostLogMessage(ex.ToString, Nothing, "[DB]"))
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, ex, DateTime.Now))
    End Sub

    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogInfo(info, pushToClients)
        If storeAsStartupInformation AndAlso _CanStoreStartupInfo Then _StartUpInformationCollection.Add(New clsHostLogMessage(info, Nothing, "[DB]"))
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, DateTime.Now, False))
    End Sub
    ''' <summary>
    ''' Event-log messages are never stored as startup information.
    ''' </summary>
    Public Sub LogEventLog(info As String)
        _LogWrapper.LogEventLog(info)
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, DateTime.Now, False))
    End Sub

    Public Function GetStartupLogs() As List(Of clsHostLogMessage)
        ' Collection closes first, so startup-flagged messages logged after this call are no
        ' longer kept.
        _CanStoreStartupInfo = False
        Dim output = New List(Of clsHostLogMessage)
        Try
            If _StartUpInformationCollection Is Nothing OrElse _StartUpInformationCollection.Count = 0 Then Return output
            output.AddRange(_StartUpInformationCollection)
            ' Clearing after copying means a second call returns an empty list.
            _StartUpInformationCollection.Clear()
        Catch ex As Exception
        End Try
        Return output
    End Function

End Module
