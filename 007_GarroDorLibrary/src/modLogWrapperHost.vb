' Module-wide logging front end for the host: each LogError and LogInfo call goes to a shared
' clsPushLogger, can be buffered as a startup message, and is handed to an info callback. init
' replaces the placeholder logger with one whose push path is Push and whose gate is CanPush.
' Pushing to websocket clients needs both InitWebsocketSender and SetPushLogDK to have run, and
' the data configuration's value must allow it. The startup buffer only collects messages between
' InitStartUpLogging and the next GetStartupLogs, which drains it. The many overloads differ only
' in the pushToClients and storeAsHostStartupInformation flags they pass on.
Option Strict On
Option Explicit On

Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler

Module modLogWrapperHost
    Private Const _LoggingSystem As String = "GarroDor"

    Private _WebsocketSender As IHostWebsocketSender

    Private _PushLogDK As clsDataKonfig

    ''' <summary>
    ''' Placeholder so that the Log calls have a logger before init runs; it is built without push
    ''' callbacks.
    ''' </summary>
    Private _LogWrapper As clsPushLogger = New clsPushLogger("GarroDorLoggingNotInitialized", Nothing, Nothing, True, True, False)
    Private _CanWriteHostStartupInfo As Boolean = False
    Private _StartUpInformationCollection As List(Of clsHostLogMessage) = New List(Of clsHostLogMessage)
    Private _CanPush As Boolean = False
    Private _PushLogDKIsSet As Boolean = False

    ''' <summary>
    ''' Starts as a no-op so that the Invoke calls below have a target even when no callback was
    ''' registered.
    ''' </summary>
    Private _InfoCallback As Action(Of HostLoggingItem) = Sub(message)
                                                          End Sub

    Sub init(ByVal console As Boolean, ByVal file As Boolean)
        _LogWrapper = New clsPushLogger(_LoggingSystem, AddressOf Push, AddressOf CanPush, console, file, False)
    End Sub

    Sub InitWebsocketSender(ByVal sender As IHostWebsocketSender)
        _WebsocketSender = sender
    End Sub

    Sub InitInfoLoggingCallback(ByVal infoCallback As Action(Of HostLoggingItem))
        ' Passing Nothing keeps the callback that is already set rather than clearing it.
        If Not infoCallback Is Nothing Then
            _InfoCallback = infoCallback
        End If
    End Sub

    Public Sub InitStartUpLogging()
        _CanWriteHostStartupInfo = True
    End Sub

    Function GetStartupLogs() As List(Of clsHostLogMessage)
        ' Cleared first, so even an empty or failed read ends startup collection and later
        ' "ForHostStartUp" calls stop buffering.
        _CanWriteHostStartupInfo = False

        Dim theStartupLogs As New List(Of clsHostLogMessage)

        Try

            If _StartUpInformationCollection Is Nothing OrElse _StartUpInformationCollection.Count = 0 Then
                Return theStartupLogs
            End If

            ' Copies and then clears, so each buffered message is returned by one call only. On an
            ' exception, whatever was copied so far is returned.
            theStartupLogs.AddRange(_StartUpInformationCollection)
            _StartUpInformationCollection.Clear()
        Catch ex As Exception

        End Try

        Return theStartupLogs
    End Function

    Sub SetPushLogDK(dk As clsDataKonfig)
        If dk Is Nothing Then Exit Sub
        _PushLogDK = dk
        _PushLogDKIsSet = True
        ' The current value is read once here, and afterwards only the ValueChanged handler
        ' refreshes _CanPush. A result of 1 turns pushing on.
        _CanPush = (1 = dk.LastValueBool(True, 1))
        AddHandler _PushLogDK.ValueChanged, AddressOf PushLogDKValueChangedHandler

        Trace.WriteLine("Property changed handler for push dk registered")
    End Sub

    Private Sub PushLogDKValueChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Ignores events whose sender is not a clsDataKonfig.
        If sender Is Nothing OrElse TypeOf sender IsNot clsDataKonfig Then Exit Sub
        Dim dk = DirectCast(sender, clsDataKonfig)

        _CanPush = (1 = dk.LastValueBool(True, 1))

        Trace.WriteLine($"Host can push messages: {_CanPush}")
    End Sub

    Sub LogError(info As String, Optional pushToClients As Boolean = False, Optional storeAsHostStartupInformation As Boolean = False)
        _LogWrapper.LogError(info, pushToClients)
        If storeAsHostStartupInformation AndAlso _CanWriteHostStartupInfo Then _StartUpInformationCollection?.Add(New clsHostLogMessage(info, Nothing, ""))
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, Date.Now, True))
    End Sub

    Sub LogError(ex As Exception, Optional pushToClients As Boolean = False, Optional storeAsHostStartupInformation As Boolean = False)
        _LogWrapper.LogError(ex, pushToClients)
        ' The buffered text is the full ex.ToString(), including the stack trace.
        If storeAsHostStartupInformation AndAlso _CanWriteHostStartupInfo Then _StartUpInformationCollection?.Add(New clsHostLogMessage(ex.ToString(), Nothing, ""))
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, ex, Date.Now))
    End Sub

    Sub LogErrorForHostStartUp(message As String, Optional pushToClients As Boolean = False)
        ' Wrapping the text in an InvalidOperationException routes it through the exception
        ' overload, so it is logged and buffered in an exception's string form.
        LogError(New InvalidOperationException(message), pushToClients, True)
    End Sub

    Sub LogErrorForHostStartUp(ex As Exception, Optional pushToClients As Boolean = False)
        LogError(ex, pushToClients, True)
    End Sub

    Sub LogErrorAndPush(ex As Exception, Optional storeAsHostStartupInformation As Boolean = False)
        LogError(ex, True, storeAsHostStartupInformation)
    End Sub

    Sub LogErrorAndPush(errorMessage As String, Optional storeAsHostStartupInformation As Boolean = False)
        LogErrorAndPush(New InvalidOperationException(errorMessage), storeAsHostStartupInformation)
    End Sub

    Sub LogErrorForHostStartUpAndPush(ex As Exception)
        LogError(ex, True, True)
    End Sub

    Sub LogInfo(info As String, Optional pushToClients As Boolean = False, Optional storeAsHostStartupInformation As Boolean = False)
        _LogWrapper.LogInfo(info, pushToClients)
        If storeAsHostStartupInformation AndAlso _CanWriteHostStartupInfo Then _StartUpInformationCollection?.Add(New clsHostLogMessage(info, Nothing, ""))
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, Date.Now, False))
    End Sub

    Sub LogInfoForHostStartUp(info As String, Optional pushToClients As Boolean = False)
        LogInfo(info, pushToClients, True)
    End Sub

    Sub LogInfoAndPush(info As String, Optional storeAsHostStartupInformation As Boolean = False)
        LogInfo(info, True, storeAsHostStartupInformation)
    End Sub

    Sub LogInfoForHostStartUpAndPush(info As String)
        LogInfo(info, True, True)
    End Sub

    Friend Sub PushLogError(ex As Exception, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False)
        _LogWrapper.PushLogError(ex, prependDateString, forcePush)
    End Sub

    Friend Sub PushLogInfo(info As String, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False)
        _LogWrapper.PushLogInfo(info, prependDateString, forcePush)
    End Sub

    Friend Sub PushLogCustom(info As String, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False, Optional messageIdentifier As String = "[???]")
        _LogWrapper.PushLogCustom(info, prependDateString, forcePush, messageIdentifier)
    End Sub

    Friend Sub Push(message As String)
        ' Broadcasts to every connected client, and does nothing until InitWebsocketSender has
        ' supplied a sender.
        _WebsocketSender?.SendMessageToAllClients("configlog", message, "d", CStr(-7), False)
    End Sub

    Friend Function CanPush() As Boolean
        ' All three conditions must hold (the configuration was set, it is still non-null, and a
        ' sender exists); otherwise pushing stays off whatever _CanPush says.
        If _PushLogDKIsSet AndAlso _PushLogDK IsNot Nothing AndAlso _WebsocketSender IsNot Nothing Then
            Return _CanPush
        End If

        Return False
    End Function

    Public Sub LogDebugInfoFunctionName()
        ' Frame 1 is the caller, so this logs the name of the method that called
        ' LogDebugInfoFunctionName.
        _LogWrapper.LogInfo(New StackTrace().GetFrame(1).GetMethod().Name, False)
    End Sub

    Public Sub LogFailedStartUpToFile(message As String)
        Try
            Dim path As String = modAssembly.GetAssemblyPath()
            Dim subPath As String = System.IO.Path.Combine(path, "StartupFailureLogs")
            ' The timestamp has one-second resolution, so two failures written within the same
            ' second target the same file and the later one overwrites it.
            Dim fileName = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".log"
            Dim fullPath As String = System.IO.Path.Combine(subPath, fileName)

            If Not System.IO.Directory.Exists(subPath) Then
                System.IO.Directory.CreateDirectory(subPath)
            End If

            ' Skips the write when the folder still does not exist after the attempt to create it.
            If Not System.IO.Directory.Exists(subPath) Then
                Exit Sub
            End If

            System.IO.File.WriteAllText(fullPath, message)
        Catch ex As Exception
            ' Failures here only reach the debug output, so writing a startup failure log does not
            ' throw to the caller.
            Debug.WriteLine(ex)
        End Try

    End Sub

    Friend Sub LogEventLog(input As String)
        _LogWrapper.LogEventLog(input)
    End Sub
End Module
