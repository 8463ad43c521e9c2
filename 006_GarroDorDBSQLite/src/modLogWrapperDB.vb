' Routes log messages from the SQLite database layer through a push logger tagged with one system
' name. Each log call writes to that logger, forwards a HostLoggingItem to an info callback, and
' can optionally keep a copy in a startup list. InitialiseLogger replaces the default logger,
' which has no push action and logs to console and file. InitStartUpLogging switches collection
' on, and it stays on until GetStartupLogs takes and clears the list.
Imports SiMon_Classes
Module modLogWrapperDB

    Private Const _LoggingSystem As String = "SiMonDBSQLite"

    ''' <summary>
    ''' Until InitStartUpLogging runs, the storeAsStartupInformation argument of every log call is
    ''' ignored.
    ''' </summary>
    Private _CanStoreStartupInfo As Boolean = False
    Private ReadOnly _StartUpInformationCollection As List(Of clsHostLogMessage) = New List(Of clsHostLogMessage)

    Private _LogWrapper As New clsPushLogger(_LoggingSystem, Nothing, Nothing, True, True)
    ''' <summary>
    ''' The default callback does nothing, so log calls work before InitInfoLoggingCallback is
    ''' called.
    ''' </summary>
    Private _InfoCallback As Action(Of HostLoggingItem) = Sub(message)
                                                              ' nothing to do
                                                          End Sub


    Public Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        _LogWrapper = New clsPushLogger(_LoggingSystem, pushAction, canPushFunc, logConsole, logFile)
    End Sub

    Public Sub InitInfoLoggingCallback(infoCallback As Action(Of HostLoggingItem))
        ' Passing Nothing keeps the current callback instead of clearing it.
        If infoCallback IsNot Nothing Then
            _InfoCallback = infoCallback
        End If
    End Sub

    Public Sub InitStartUpLogging()
        _CanStoreStartupInfo = True
    End Sub

#Region "Logging"
    Public Sub LogError(message As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(message, pushToClients)

        If storeAsStartupInformation AndAlso _CanStoreStartupInfo Then
            _StartUpInformationCollection.Add(New clsHostLogMessage(message, Nothing, "[DB]"))
        End If

        ' The last argument marks the item as an error. LogInfo and LogEventLog pass False.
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

        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, Date.Now, False))
    End Sub

    Public Sub LogEventLog(info As String)
        _LogWrapper.LogEventLog(info)
        _InfoCallback?.Invoke(New HostLoggingItem(_LoggingSystem, info, Date.Now, False))
    End Sub

    ' get and reset startup logging
    Public Function GetStartupLogs() As List(Of clsHostLogMessage)
        ' Collection is turned off before the list is read, so later startup-flagged messages are
        ' dropped. A second call returns an empty list unless InitStartUpLogging is run again.
        _CanStoreStartupInfo = False
        Dim pList As New List(Of clsHostLogMessage)

        Try
            If _StartUpInformationCollection Is Nothing OrElse _StartUpInformationCollection.Count = 0 Then Return pList
            ' The caller gets a new list, so clearing the stored collection does not empty it.
            ' Exceptions here are swallowed and whatever was copied is returned.
            pList.AddRange(_StartUpInformationCollection)
            _StartUpInformationCollection.Clear()
        Catch ex As Exception

        End Try

        Return pList
    End Function
#End Region
End Module
