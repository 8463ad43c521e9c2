' Forms an abstract base for websocket connections. It tracks whether the connection is usable,
' turns that into a connection-information state, and raises change events through a captured
' synchronization context. Subclasses supply Init and CloseAllConnections, which InitConnection
' and ManuallyClose call. Setting ConnectionUsable runs CheckIfConnectionUseable, which retunes
' the ping timer, promotes a "trying to connect" state to its "connected" partner, logs a readable
' status and posts ConnectionStateChanged. The module at the end lists which states count as
' connected.
Imports System.Net.WebSockets
Imports WebSockets.Client
Imports WebSockets.Server
Imports WebSockets.Common
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports SiMon_Classes.modWebsocket
Imports SiMon_Classes

Imports Newtonsoft.Json.Linq
Imports System.Text
Imports SiMon_Logging

Public MustInherit Class clsWSBase
    Implements System.ComponentModel.INotifyPropertyChanged, IWebsocket

    Private LogWrapper As clsMainLogger
    ''' <summary>
    ''' Shared, so every instance built afterwards uses this platform for its default logger; it
    ''' must be set before construction to take effect.
    ''' </summary>
    Public Shared LoggerPlatform As clsMainLogger.LoggerPlatform = clsMainLogger.LoggerPlatform.maui_maui
    Private Shared GuidLock As New Object()

    ''' <summary>
    ''' MyGUID already has its value here because field initializers run before the constructor
    ''' body, so the default log name carries this instance's GUID.
    ''' </summary>
    Public Sub New(ByVal NewInitInfo As clsWSInitInfo)
        InitInfo = NewInitInfo

        If InitInfo.logginObj Is Nothing Then
            InitInfo.logginObj = New WebSocketLogger(New clsMainLogger(True, True, "clsWSBaseLog_" & MyGUID.ToString(), LoggerPlatform))
        End If
        LogWrapper = InitInfo.logginObj.GetLogWrapper()
    End Sub

    ''' <summary>
    ''' Captures the context of the constructing thread. When it is Nothing, events are raised
    ''' directly on whichever thread changed the state.
    ''' </summary>
    Private context As SynchronizationContext = SynchronizationContext.Current
    Protected pingMessage As String = ""
    Protected pingAnswer As String = ""

    ''' <summary>
    ''' Only its Interval is managed here, and only when it is not Nothing.
    ''' </summary>
    Public WebSocketPingTimer As Timers.Timer = Nothing
    ''' <summary>
    ''' Both intervals are in milliseconds: 1000 while the connection is not usable, 5000 once it
    ''' is.
    ''' </summary>
    Public PingTimerInterval As Double = 1000
    Public PingTimerIntervalAfterConnect As Double = 5000

    Public InitInfo As clsWSInitInfo = Nothing

    Public activeClient As WebSocketBase = Nothing

    Public MyGUID As Guid = GuidGen()

    ''' <summary>
    ''' Last usable value acted upon, starting False. An initial False does nothing beyond the
    ''' property notification, while the first True counts as a transition.
    ''' </summary>
    Private oldConnectionState As Boolean = False
    Public Sub InitConnection() Implements IWebsocket.InitConnection
        Me.Init()
    End Sub

    Public Function GetActiveClient() As WebSocketBase Implements IWebsocket.GetActiveClient
        Return activeClient
    End Function

    Public Function GetWSBase() As clsWSBase Implements IWebsocket.GetWSBase
        Return Me
    End Function

    Private _wasManuallyKilled As Boolean = False
    Public Property WasManuallyKilled As Boolean Implements IWebsocket.WasManuallyKilled
        Get
            Return _wasManuallyKilled
        End Get
        Set(ByVal value As Boolean)
            _wasManuallyKilled = value
            OnPropertyChanged()
        End Set
    End Property
    Private _ConnectionInformationEnumValue As enumConnectionInformation = enumConnectionInformation.wsConnInfo_unknown
    Public Property ConnectionInformationEnumValue() As enumConnectionInformation Implements IWebsocket.ConnectionInformationEnumValue
        Get
            Return _ConnectionInformationEnumValue
        End Get
        Set(ByVal value As enumConnectionInformation)
            ' Events fire only on a real change. PropertyChanged is raised synchronously, while
            ' ConnectionInformationAsEnumChanged is posted to the context.
            If Not value = _ConnectionInformationEnumValue Then
                _ConnectionInformationEnumValue = value
                OnPropertyChanged()
                OnConnectionInformationChangedPost(_ConnectionInformationEnumValue)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Example: the state is tryingToConnectLocal and ConnectionUsable becomes True. The interval
    ''' becomes 5000 and the state becomes connectedLocal. The log reads "Connection update: " plus
    ''' that state's description, and ConnectionStateChanged(True) is posted. Setting True again
    ''' does nothing. Setting False restores 1000, keeps the state and logs it as the reason.
    ''' </summary>
    Private Sub CheckIfConnectionUseable()
        Try
            Dim actualConnectionState As Boolean = ConnectionUsable

            If oldConnectionState <> actualConnectionState Then
                oldConnectionState = actualConnectionState
                ' if connection is usable, increase Ping Intervall:
                If Not WebSocketPingTimer Is Nothing Then
                    If actualConnectionState Then
                        WebSocketPingTimer.Interval = PingTimerIntervalAfterConnect
                    Else
                        WebSocketPingTimer.Interval = PingTimerInterval
                    End If
                End If

                If actualConnectionState = True Then
                    Select Case ConnectionInformationEnumValue
                        Case enumConnectionInformation.wsConnInfo_tryingToConnectLocal
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_connectedLocal)
                        Case enumConnectionInformation.wsConnInfo_tryingToConnectPunchThrough
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_connectedPunchThrough)
                        Case enumConnectionInformation.wsConnInfo_tryingToConnectToRouter
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_connectedRouter)
                        ' A True transition from any state other than the three "trying" ones,
                        ' including an already connected one, resets the information to unknown.
                        Case Else
                            SetConnectionInformation(enumConnectionInformation.wsConnInfo_unknown)
                    End Select
                End If
                OnConnectionStateChangedPost(actualConnectionState)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The setter notifies even when the value is unchanged. CheckIfConnectionUseable then filters
    ''' out repeats.
    ''' </summary>
    Public Property ConnectionUsable As Boolean Implements IWebsocket.ConnectionUsable
        Get
            Return _connectionUseable
        End Get
        Set(ByVal value As Boolean)
            _connectionUseable = value
            OnPropertyChanged("ConnectionUsable")
            CheckIfConnectionUseable()
        End Set
    End Property
    Private _WSConnectionType As WSConnectionType
    Public Property WSConnectionType As WSConnectionType
        Get
            Return _WSConnectionType
        End Get
        Set(ByVal value As WSConnectionType)
            _WSConnectionType = value
            OnPropertyChanged("WSConnectionType")
        End Set
    End Property
    Private _skipPingTimer As Boolean = False
    Public Property skipPingTimer As Boolean
        Get
            Return _skipPingTimer
        End Get
        Set(ByVal value As Boolean)
            _skipPingTimer = value
            OnPropertyChanged("skipPingTimer")
        End Set
    End Property
    Private _lastreceivedPing As Double
    Public Property LastReceivedPing As Double Implements IWebsocket.LastReceivedPing
        Get
            Return _lastreceivedPing
        End Get
        Set(ByVal value As Double)
            _lastreceivedPing = value
            OnPropertyChanged("LastReceivedPing")
        End Set
    End Property

    ''' <summary>
    ''' Returns True whatever happens, so the result does not report whether the send succeeded.
    ''' </summary>
    Public Function SendWebSocket(ByVal myClient As WebSocketBase, ByVal websocketmessage As JObject) As Boolean
        myClient.SendJObjectAfterEncryption(websocketmessage)
        Return True
    End Function
    Public Function SendWebSocket(ByVal websocketmessage As JObject) As Boolean Implements IWebsocket.SendWebSocket
        ' With no active client nothing is sent, yet True is still returned.
        activeClient?.SendJObjectAfterEncryption(websocketmessage)
        Return True
    End Function
    ''' <summary>
    ''' Only posts made after this call use the new context; posts already queued stay on the old
    ''' one.
    ''' </summary>
    Public Sub ChangeSyncContext(ByVal newContext As SynchronizationContext)
        Try
            context = newContext
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Protected MustOverride Sub Init()
    Protected MustOverride Sub CloseAllConnections()

    ''' <summary>
    ''' The flag is set before closing so that property-change handlers and any logic running during
    ''' the close already see a manual shutdown.
    ''' </summary>
    Public Sub ManuallyClose() Implements IWebsocket.ManuallyClose
        Try
            WasManuallyKilled = True
            Trace.TraceWarning(String.Format("Connection was manually closed, WasManuallyKilled: {0}", WasManuallyKilled))
            CloseAllConnections()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#Region "INotify"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' When called from a setter without an argument, the compiler fills in the calling property's
    ''' name.
    ''' </summary>
    Protected Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional name As String = "")
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
#End Region

#Region "Setup Websocket"
    ''' <summary>
    ''' Post is asynchronous, so the handler runs later on the context's thread with the value
    ''' captured at posting time.
    ''' </summary>
    Private Sub OnConnectionInformationChangedPost(ByVal e As enumConnectionInformation)
        If context IsNot Nothing Then
            context.Post(AddressOf OnConnectionInformationChanged, e)
        Else
            OnConnectionInformationChanged(e)
        End If
    End Sub
    Private Sub OnConnectionInformationChanged(ByVal e As enumConnectionInformation)
        RaiseEvent ConnectionInformationAsEnumChanged(Me, e)
    End Sub

    Private Sub OnConnectionStateChanged(isConnected As Boolean)
        RaiseEvent ConnectionStateChanged(Me, isConnected)
    End Sub
    Private Sub OnConnectionStateChangedPost(isConnected As Boolean)
        Try
            ' Logging happens synchronously before posting and reads the current information
            ' value, which CheckIfConnectionUseable has already updated.
            PrintReadableConnectionStatus(isConnected, ConnectionInformationEnumValue)
            If context IsNot Nothing Then
                context.Post(AddressOf OnConnectionStateChanged, isConnected)
            Else
                OnConnectionStateChanged(isConnected)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    Private Sub PrintReadableConnectionStatus(ByVal isConnected As Boolean, ByVal connectionInformation As enumConnectionInformation)
        Dim msgOnConnected As String = "Connection update: "
        Dim msgOffConnected As String = "Connection update: not connected, reason: "

        Dim myStringbuilder As New StringBuilder()
        If isConnected = True Then
            myStringbuilder.Append(msgOnConnected)
        Else
            myStringbuilder.Append(msgOffConnected)
        End If

        myStringbuilder.Append(connectionInformation.GetEnumDescription())

        LogInfo(myStringbuilder.ToString())
    End Sub
    Protected Sub RaiseEventTextReceived(sender As Object, e As WebSockets.Events.TextFrameEventArgs)
        RaiseEvent TextReceived(sender, e)
    End Sub
    Protected Sub RaiseEventJObjectReceived(sender As Object, e As JObject)
        ' Forwards Me as the sender and drops the incoming sender, unlike TextReceived, which
        ' passes its sender through.
        RaiseEvent JObjectReceived(Me, e)
    End Sub
    ''' <summary>
    ''' The shared lock serializes GUID creation across all instances, including field initializers
    ''' running on different threads.
    ''' </summary>
    Private Shared Function GuidGen() As Guid
        SyncLock GuidLock
            Return Guid.NewGuid()
        End SyncLock
    End Function

    ''' <summary>
    ''' If the logger itself throws, the error falls back to Trace, so logging never raises out of
    ''' here.
    ''' </summary>
    Public Sub LogError(ByVal exception As Exception)
        Try
            LogWrapper?.LogError(exception)
        Catch ex As Exception
            Trace.TraceError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes with this instance's GUID so that output from several connections in one log can be
    ''' told apart.
    ''' </summary>
    Public Sub LogInfoWithGuid(ByVal info As String)
        Try
            LogWrapper?.LogInfo($"[{MyGUID}] {info}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses a fixed tag instead of the GUID, and routes its own failures through LogError.
    ''' </summary>
    Public Sub LogInfo(ByVal info As String)
        Try
            LogWrapper?.LogInfo($"[Websocket] {info}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the target first, so it ends as a copy of the source holding the same item
    ''' references.
    ''' </summary>
    Public Shared Sub UpdateMyCollection(Of T)(ByVal myTargetCollection As ObservableCollection(Of T), ByVal mySourceCollection As ObservableCollection(Of T))
        myTargetCollection.Clear()
        For Each lGroupconfig In mySourceCollection
            myTargetCollection.Add(lGroupconfig)
        Next
    End Sub
    ''' <summary>
    ''' Does not clear the target, so items are appended after any already queued. A bounded, full
    ''' collection blocks on Add.
    ''' </summary>
    Public Shared Sub UpdateMyCollection(Of T)(ByVal myTargetCollection As BlockingCollection(Of T), ByVal mySourceCollection As ObservableCollection(Of T))
        For Each lGroupconfig In mySourceCollection
            myTargetCollection.Add(lGroupconfig)
        Next
    End Sub

    Public Shared Function CompressString(ByVal text As String) As String
        Return modWebsocket.CompressString(text)
    End Function
    Public Shared Function DecompressString(ByVal compressedText As String) As String
        Return modWebsocket.DecompressString(compressedText)
    End Function
    ''' <summary>
    ''' A missing key makes GetValue return Nothing, and the ToString call then fails. The error is
    ''' logged and an empty string is returned instead.
    ''' </summary>
    Public Function TryReadData(ByVal myData As JObject, ByVal valueToRead As String) As String
        Dim ReadValuetask As String = ""
        Try
            ReadValuetask = myData.GetValue(valueToRead).ToString()
        Catch ex As Exception
            LogError(ex)
        End Try
        Return ReadValuetask
    End Function
    ''' <summary>
    ''' Returns the Description attribute text when the enum field has one; otherwise it returns the
    ''' constant's name.
    ''' </summary>
    Public Function GetEnumDescription(ByVal EnumConstant As [Enum]) As String
        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim attr() As System.ComponentModel.DescriptionAttribute = CType(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
        Return If(attr.Length > 0, attr(0).Description, EnumConstant.ToString())
    End Function
    ''' <summary>
    ''' Catches exceptions thrown by PropertyChanged handlers, which run synchronously inside the
    ''' property setter.
    ''' </summary>
    Protected Sub SetConnectionInformation(ByVal input As enumConnectionInformation)
        Try
            ConnectionInformationEnumValue = input
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#End Region 'Setup Websocket
    Public Event TextReceived(sender As Object, e As WebSockets.Events.TextFrameEventArgs) Implements IWebsocket.TextReceived
    Public Event JObjectReceived(sender As Object, e As JObject) Implements IWebsocket.JObjectReceived

    Public Event ConnectionInformationAsEnumChanged(sender As Object, e As enumConnectionInformation) Implements IWebsocket.ConnectionInformationAsEnumChanged
    Public Event ConnectionStateChanged(sender As Object, isConnected As Boolean) Implements IWebsocket.ConnectionStateChanged

    ''' <summary>
    ''' Backing field for ConnectionUsable, defaulting to False in step with oldConnectionState.
    ''' </summary>
    Private _connectionUseable As Boolean
End Class

Public Module EnumConnectionInformationExtensions

    ''' <summary>
    ''' The "trying to connect" and unknown states are absent, so they report as not connected.
    ''' </summary>
    Private ReadOnly _ConnectedStates As New HashSet(Of enumConnectionInformation) From {
        enumConnectionInformation.wsConnInfo_connected,
        enumConnectionInformation.wsConnInfo_connectedLocal,
        enumConnectionInformation.wsConnInfo_connectedPunchThrough,
        enumConnectionInformation.wsConnInfo_connectedRouter
    }

    ''' <summary>
    ''' The argument is passed ByRef but only read, so the caller's variable is never changed.
    ''' </summary>
    Public Function IsConnectedState(ByRef state As enumConnectionInformation) As Boolean
        Return _ConnectedStates.Contains(state)
    End Function

End Module
