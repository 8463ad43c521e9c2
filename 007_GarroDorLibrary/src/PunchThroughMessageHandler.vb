' Keeps the cache's shared list of active punch-through entries in step with incoming
' punch-through data, and runs one outgoing websocket client for each entry that reaches step 2.
' InsertOrUpdatePunchThrough matches entries by punch-through GUID and, at step 2, replaces the
' entry's client with a new one aimed at the router address held in the cache. Text from those
' clients goes through the inherited CalcWebsocketMessage, and any non-empty reply is sent back
' encrypted on the same socket. A disconnect or a connect timeout removes the entry again. Both
' the insert path and the remove path change the list only while holding the cache's punch-through
' semaphore.
Imports GarroDor.DB
Imports WebSockets.Common
Imports WebSockets.Common.Punchthrough
Imports WebSockets.Events
Imports System.Net.WebSockets
Imports System.Text.Json
Imports WebSockets.Interface
Imports MQTTnet

Public Class PunchThroughMessageHandler
    Inherits WebsocketMessageHandler
    Implements IPunchThroughMessageHandler

    ''' <summary>
    ''' This handler creates one logger and hands it to every punch client it builds, so all of them
    ''' write to the same log.
    ''' </summary>
    Private _tcpPunchLogger As New WebSocketLogger(New SiMon_Logging.clsMainLogger(True, True, "GarroDorTCPPunchClients", SiMon_Logging.clsMainLogger.LoggerPlatform.Host, True, Nothing, SiMon_Logging.SimonLogLevel.Info))
    Public Sub New(dataCache As clsCache,
                   websocketCache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache,
                   initInfo As SiMon_Classes.clsIniOutput,
                   dbHandler As SIMON.IDBHandler,
                   websocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender,
                   userAuthorization As IUserAuthorization)
        MyBase.New(dataCache, websocketCache, initInfo, dbHandler, websocketSender, userAuthorization)
    End Sub

    ''' <summary>
    ''' The whole method runs under the punch-through semaphore. For example, data for an unseen
    ''' GUID at step 1 only adds an entry with no client; a later call with the same GUID at step 2
    ''' swaps in the new data and starts a client for it.
    ''' </summary>
    Public Sub InsertOrUpdatePunchThrough(punchThroughData As clsPunchThroughHelper) Implements IPunchThroughMessageHandler.InsertOrUpdatePunchThrough
        With _WebsocketCache.PunchThroughInfo
            Dim clients As System.Collections.ObjectModel.ObservableCollection(Of Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough) = .Clients
            Dim semaphore As System.Threading.SemaphoreSlim = .Semaphore
            Try
                semaphore.Wait()

                Dim newPunchThrough As Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough = clients.FirstOrDefault(Function(x) x.PunchThroughInfo.punchthroughGUID = punchThroughData.punchthroughGUID)
                If newPunchThrough Is Nothing Then
                    newPunchThrough = New Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough(punchThroughData)
                    clients.Add(newPunchThrough)
                Else
                    ' An existing entry keeps its object and any client it already has; only its
                    ' data is replaced.
                    newPunchThrough.PunchThroughInfo = punchThroughData
                End If

                ' Only step 2 starts a client; for every other step the data is just stored.
                Select Case newPunchThrough.PunchThroughInfo.CurrentStep
                    Case 2
                        If newPunchThrough.PunchClient IsNot Nothing Then
                            ' The handlers come off before the close, so closing the old client
                            ' cannot reach RemovePunchClientFromCollection, which would wait on
                            ' the semaphore held here and drop the entry being reused.
                            RemoveHandler newPunchThrough.PunchClient.TextReceived, AddressOf PunchClient_TextReceived
                            RemoveHandler newPunchThrough.PunchClient.ConnectionStateChanged, AddressOf PunchClient_ConnectionStateChanged
                            RemoveHandler newPunchThrough.PunchClient.ConnectTimeoutReached, AddressOf PunchClient_ConnectTimeoutReached
                            newPunchThrough.PunchClient.ManuallyClose()
                        End If
                        InitNewPunchClient(newPunchThrough)
                End Select
            Finally
                semaphore.Release()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' This runs while the caller holds the semaphore. The client is aimed at whatever network,
    ''' channel, IP and port the cache's router information holds at this moment.
    ''' </summary>
    Private Sub InitNewPunchClient(currentPunchThrough As Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough)
        Dim cache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache = _WebsocketCache
        If cache Is Nothing Then Return
        Dim routerInfo As Simon_MobileAppWebsocketVBHandler.RouterInformation = cache.RouterInfo
        Dim tmpInitInfo As New Simon_MobileAppWebsocketVBHandler.clsWSInitInfo With
            {
                .isHost = False,
                .isRemoteConnection = True,
                .networkname = routerInfo.TargetNetwork,
                .targetChannel = routerInfo.Channel,
                .targetIP = routerInfo.IP,
                .targetPort = CInt(routerInfo.Port),
                .logginObj = _tcpPunchLogger
            }
        Dim newClient As New Simon_MobileAppWebsocketVBHandler.clsWSHostClient(tmpInitInfo, currentPunchThrough.PunchThroughInfo)

        ' The client is stored first because AddHandler reads it back from the entry; the handlers
        ' go on before InitConnection so that events raised while connecting are not missed.
        currentPunchThrough.PunchClient = newClient
        currentPunchThrough.WSInitInfo = tmpInitInfo

        AddHandler currentPunchThrough.PunchClient.TextReceived, AddressOf PunchClient_TextReceived
        AddHandler currentPunchThrough.PunchClient.ConnectionStateChanged, AddressOf PunchClient_ConnectionStateChanged
        AddHandler currentPunchThrough.PunchClient.ConnectTimeoutReached, AddressOf PunchClient_ConnectTimeoutReached
        currentPunchThrough.PunchClient.InitConnection()
    End Sub

    Private Sub PunchClient_ConnectionStateChanged(sender As Object, isConnected As Boolean)
        If isConnected = False Then
            RemovePunchClientFromCollection(sender)
        End If
    End Sub

    Private Sub PunchClient_TextReceived(sender As Object, e As TextFrameEventArgs)
        Try
            If (TypeOf sender Is WebSocketBase) = False Then Return
            Dim clientWS As WebSocketBase = DirectCast(sender, WebSocketBase)
            ' JObject.Parse throws on text that is not a JSON object, and the catch logs that
            ' error together with the raw frame.
            Dim tmpJSONObject As Newtonsoft.Json.Linq.JObject = CalcWebsocketMessage(Newtonsoft.Json.Linq.JObject.Parse(e.Text), clientWS, False, "PunchClient_TextReceived")
            If tmpJSONObject Is Nothing OrElse tmpJSONObject.Count = 0 Then Return
            clientWS.SendJObjectAfterEncryption(tmpJSONObject)
        Catch ex As Exception
            LogError(New Exception($"WebsocketData: |{e.Text}|", ex), False, False)
        End Try
    End Sub

    Private Sub PunchClient_ConnectTimeoutReached(sender As Object)
        Try
            LogInfo("ConnectTimeoutReached removing Connection", False, False)
            RemovePunchClientFromCollection(sender)
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Entries are matched by the client's MyGUID, not by reference. A sender that is not a
    ''' clsWSBase throws on the cast and is logged by the catch. An early return when nothing
    ''' matches still releases the semaphore through Finally.
    ''' </summary>
    Private Sub RemovePunchClientFromCollection(client As Object)
        With _WebsocketCache.PunchThroughInfo
            Dim clients As System.Collections.ObjectModel.ObservableCollection(Of Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough) = .Clients
            Dim semaphore As System.Threading.SemaphoreSlim = .Semaphore
            Try
                semaphore.Wait()

                Dim clientBase As Simon_MobileAppWebsocketVBHandler.clsWSBase = DirectCast(client, Simon_MobileAppWebsocketVBHandler.clsWSBase)
                Dim foundClient As Simon_MobileAppWebsocketVBHandler.clsActivePunchThrough = clients.FirstOrDefault(Function(x) x.PunchClient IsNot Nothing AndAlso x.PunchClient.MyGUID = clientBase.MyGUID)
                If foundClient Is Nothing Then Return
                foundClient.PunchClient.ManuallyClose()
                clients.Remove(foundClient)
            Catch ex As Exception
                LogError(ex, False, False)
            Finally
                semaphore.Release()
            End Try
        End With
    End Sub
End Class
