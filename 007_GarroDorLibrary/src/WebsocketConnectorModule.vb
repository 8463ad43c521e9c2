Imports SiMon_Classes
Imports SiMon_Classes.StaticProperties
Imports SiMon_Common.Interfaces
Imports GarroDor.DB
Imports System.Collections.ObjectModel
Imports Simon_MobileAppWebsocketVBHandler
Imports Newtonsoft.Json.Linq
Imports SiMon_Compilation
Imports System.Threading
Imports WebSockets.Common

Public Class WebsocketConnectorModule
    Inherits SiMonModuleBase

    Private ReadOnly _DatakonfigNameService As IDataKonfigNameService
    Private ReadOnly _WebsocketCache As IHostWebsocketCache

    Public Sub New(cacheinstance As clsCacheBase, datakonfigNameService As IDataKonfigNameService, websocketCache As IHostWebsocketCache)
        MyBase.New(cacheinstance)
        _DatakonfigNameService = datakonfigNameService
        _WebsocketCache = websocketCache
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.HostWebsocketConnector

    Public Overrides Property InitOrderNumber As Long = 26 'After instance

    Public Overrides Property ShutDownOrderNumber As Long = 22 'Before instance

    Public Overrides Property SystemName As String = "[HostWebsocketConnector]"

    Private Sub CopiedLoad()

        Try
            Dim CacheInstance = HostCacheInstance
            Dim NewWebsocketConnectors As ObservableCollection(Of clsHostWebsocketConnector)
            NewWebsocketConnectors = CacheInstance.CachedHostWebsocketConnectors
            If NewWebsocketConnectors Is Nothing Then Exit Sub
            ' Only active entries of type clsWebsocketConnectorMatch are started; other
            ' entries in the collection are skipped.
            For Each newconnector As clsWebsocketConnectorMatch In NewWebsocketConnectors.OfType(Of clsWebsocketConnectorMatch).Where(Function(x) x.Active = True)
                ' A connector with neither reads nor writes gets no client and is never added
                ' to Clients.
                If newconnector.Reads.Count <= 0 AndAlso newconnector.Writes.Count <= 0 Then Continue For
                Dim newInfo As New clsWSClient(GetInitInfo(newconnector))
                ' Handlers are attached before InitConnection so that events raised from it
                ' are already handled.
                AddHandler newInfo.ConnectionStateChanged, AddressOf NewClient_ConnectionStateChanged
                AddHandler newInfo.JObjectReceived, AddressOf NewClient_JObjectReceived
                newconnector.WebsocketClient = newInfo
                newInfo.InitConnection()
                ' The handlers find their connector in Clients by MyGUID, so any event this
                ' client raises before this Add finds nothing and is ignored.
                _WebsocketCache.WebsocketConnectorInfo.Clients.Add(newconnector)
            Next
        Catch ex As Exception
            LogInfoForHostStartUpAndPush($"{SystemName} -> EXCEPTION ON INIT: {ex.Message}")
            LogErrorForHostStartUpAndPush(ex)
        Finally
            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        End Try
    End Sub

    Private Sub CopiedUnLoad()
        Try
            LogInfo($"{SystemName} Unloading...")
            Dim cachedconnectors = _WebsocketCache.WebsocketConnectorInfo.Clients.GetAllValues
            If cachedconnectors IsNot Nothing Then
                For Each connection In cachedconnectors
                    If connection.WebsocketClient Is Nothing Then Continue For
                    ' Only JObjectReceived is detached here; ConnectionStateChanged stays
                    ' attached so the close raised by ManuallyClose still reaches
                    ' NewClient_ConnectionStateChanged, which detaches it once
                    ' WasManuallyKilled is set.
                    RemoveHandler connection.WebsocketClient.JObjectReceived, AddressOf NewClient_JObjectReceived
                    connection.WebsocketClient.ManuallyClose()
                Next
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles connection state changes for a WebSocket client. Logs the state change and manages
    ''' connection lifecycle events including logging connection loss or manual closure.
    ''' </summary>
    ''' <param name="sender">The WebSocket client (clsWSClient) whose connection state changed.</param>
    ''' <param name="isConnected">True if the connection is established; false if connection is lost or closed.</param>
    ''' <remarks>
    ''' When a connection is lost, the event handler logs the event but keeps the event handler registered
    ''' in expectation of a reconnection. When a connection is manually closed, the handler is unregistered
    ''' from the ConnectionStateChanged event to prevent memory leaks and orphaned handlers.
    ''' </remarks>
    Public Sub NewClient_ConnectionStateChanged(sender As Object, isConnected As Boolean)
        Dim client = CType(sender, clsWSClient)
        Dim CollectionInfo = _WebsocketCache.WebsocketConnectorInfo.Clients.GetValue(Function(x) x.WebsocketClient.MyGUID = client.MyGUID)
        If CollectionInfo Is Nothing Then Exit Sub

        If isConnected Then
            LogInfo($"{SystemName} Connectionstate Changed for {CollectionInfo.sName} to {isConnected}")
            ' This runs on every connect, including reconnects, so each reconnect requests the
            ' remote datapoints again and resends all local ones.
            RequestConfigIfNeeded(CollectionInfo)
            SendConfigIfNeeded(CollectionInfo)
        Else
            ' Only a manual close removes the handler; after a lost connection it stays
            ' attached so the reconnect again triggers the request and send steps.
            If client.WasManuallyKilled = True Then 'Manually closed connection should unregister the local handler from the event
                RemoveHandler client.ConnectionStateChanged, AddressOf NewClient_ConnectionStateChanged
                LogInfo($"{SystemName} Connectionstate Changed for {CollectionInfo.sName} to {isConnected}: Connection Close")
            Else 'Non-manually closed connections will retried and shouldnt unregister the handler from the event in the expectation of a reconnect
                LogInfo($"{SystemName} Connectionstate Changed for {CollectionInfo.sName} to {isConnected}: Connection Lost")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles incoming JSON-RPC messages from a WebSocket connector.
    ''' Matches the incoming message to a registered connector and processes data based on the method type.
    ''' </summary>
    ''' <param name="sender">The WebSocket client sending the message.</param>
    ''' <param name="info">The JSON-RPC message object containing the method and data.</param>
    ''' <remarks>
    ''' This method processes two types of methods:
    ''' - RealTimeDK: Handles real-time data updates and writes to the database
    ''' - requestdkscomp: Handles requests for datapoint configurations
    ''' </remarks>
    Public Sub NewClient_JObjectReceived(sender As Object, info As JObject)
        Try
            Dim CacheInstance = HostCacheInstance
            Dim wsBase = CType(sender, clsWSBase)
            Dim CollectionInfo = _WebsocketCache.WebsocketConnectorInfo.Clients.GetValue(Function(x) x.WebsocketClient.MyGUID = wsBase.MyGUID)
            If CollectionInfo Is Nothing Then Exit Sub
            Dim jmethod = info.GetValue("m")
            ' A message without the "m" key throws; the Catch below logs it together with the
            ' connector's address.
            If jmethod Is Nothing Then
                Dim typeInfo = If(CollectionInfo.IsRemoteConnection, $"Remote websocket connector: {CollectionInfo.Network} - {CollectionInfo.Target}", $"Local websocket connector: {CollectionInfo.Network} - {CollectionInfo.Target}:{CollectionInfo.Port}")
                Throw New ArgumentNullException(NameOf(info), $"JObject that was received did not have a Method. {typeInfo}")
            End If
            Select Case jmethod.ToString
                Case "RealTimeDK"
                    Dim dkResult = TryReadData(info, "d")
                    If String.IsNullOrEmpty(dkResult) Then Exit Sub
                    ' The payload is "name|value" with an optional trailing time, e.g.
                    ' "Pump1|1" gives name Pump1, value 1 and the current time. Empty segments
                    ' are kept, so an empty value stays in its place.
                    Dim dkResultSplit = dkResult.Split({"|"}, StringSplitOptions.None)
                    Dim dkResultName As String = dkResultSplit(0)
                    Dim dkResultValue = dkResultSplit(1)
                    Dim dkDateTime As Date = DateTime.Now
                    ' Only used when there are more than two parts. If the last part does not
                    ' parse, dkDateTime falls back to the current
                    ' time.
                    If dkResultSplit.Count > 2 AndAlso Not Date.TryParse(dkResultSplit.Last, dkDateTime) Then dkDateTime = DateTime.Now
                    Dim matchingDK As clsDataKonfig = Nothing
                    ' Reads are matched by the remote name, but the local datapoint is looked
                    ' up by DKNewName when set. With read-all, an unlisted name is looked up
                    ' locally unchanged.
                    Dim matchingRead = CollectionInfo.Reads.FirstOrDefault(Function(x) x.Active = True AndAlso x.refDKSName = dkResultName)
                    If matchingRead Is Nothing Then
                        If CollectionInfo.IsReadAll = False Then Exit Sub 'Not a read
                        CacheInstance.NewDKCacheDictionary.TryGetValue(dkResultName, matchingDK)
                    Else
                        'Make sure RefDK is up to date by updating it if it's not set
                        If matchingRead.RefDK Is Nothing Then
                            Dim DKKey = matchingRead.refDKSName
                            If Not String.IsNullOrEmpty(matchingRead.DKNewName) Then DKKey = matchingRead.DKNewName
                            CacheInstance.NewDKCacheDictionary.TryGetValue(DKKey, matchingRead.RefDK)
                        End If
                        matchingDK = matchingRead.RefDK
                    End If
                    If matchingDK Is Nothing Then Exit Sub
                    Dim DKClients As New List(Of WebSocketBase) From {wsBase.activeClient}
                    Select Case matchingDK.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            ' Parse failures throw and end up in the Catch below, so the
                            ' message is logged and the value is dropped.
                            CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(matchingDK, matchingDK.valuetyp, dkDateTime, Integer.Parse(dkResultValue), 0, 0.0, "", False, False, DKClients)

                        Case clsDataKonfig.DataKonfigTyp._Bool
                            ' Bool values arrive as integer text and go into the second numeric
                            ' argument; int values use the first, double the third, string
                            ' and CSV the text argument, dates the last one.
                            CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(matchingDK, matchingDK.valuetyp, dkDateTime, 0, Integer.Parse(dkResultValue), 0.0, "", False, False, DKClients)
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            ' Doubles are parsed with _WebsocketCulture rather than the host
                            ' culture, so the decimal separator follows that fixed culture;
                            ' the date values at 165 and 233 use the current culture instead.
                            CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(matchingDK, matchingDK.valuetyp, dkDateTime, 0, 0, Double.Parse(dkResultValue, _WebsocketCulture), "", False, False, DKClients)
                        Case clsDataKonfig.DataKonfigTyp._String
                            CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(matchingDK, matchingDK.valuetyp, dkDateTime, 0, 0, 0.0, dkResultValue, False, False, DKClients)
                        Case clsDataKonfig.DataKonfigTyp._String
                            CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(matchingDK, matchingDK.valuetyp, dkDateTime, 0, 0, 0.0, dkResultValue, False, False, DKClients)
                        Case clsDataKonfig.DataKonfigTyp._DateTime
                            CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(matchingDK, matchingDK.valuetyp, dkDateTime, 0, 0, 0.0, "", False, False, DKClients, CDate(dkResultValue))
                    End Select
                Case "requestdkscomp"
                    ' A reply is only processed when the connector reads at least one
                    ' datapoint.
                    If CollectionInfo.IsReadAny = False Then Exit Sub 'No Read
                    HandleRequestDKsCompRequestReturnCreatedDKs(CollectionInfo, info)
                Case Else
                    Exit Sub
            End Select
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Processes a requestdkscomp response containing datapoint definitions, skips system-created datapoints,
    ''' matches the rest against the connector's reads and updates the database accordingly.
    ''' </summary>
    ''' <param name="connector">The websocket connector match containing connection and read/write information</param>
    ''' <param name="info">The JObject containing the datapoint definitions</param>
    ''' <remarks>
    ''' Returned datapoints are taken only if they are requested in the connector's reads, or if the connector reads all.
    ''' Matched datapoints are then updated in the database with their current values.
    ''' </remarks>
    Private Sub HandleRequestDKsCompRequestReturnCreatedDKs(connector As Simon_MobileAppWebsocketVBHandler.clsWebsocketConnectorMatch, info As JObject)
        Dim CacheInstance = HostCacheInstance

        Dim NewReceivedDKs = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(info, "datenpunkte")
        If NewReceivedDKs Is Nothing OrElse NewReceivedDKs.Count = 0 Then Exit Sub

        ' Pairs each active read's remote name with its local name, e.g. refDKSName "Temp1"
        ' with DKNewName "Site2_Temp1" gives (Temp1, Site2_Temp1), so the remote Temp1 value
        ' is stored into local Site2_Temp1.
        Dim ExpectedDKNames As New List(Of (ReadDKRefName As String, DKMatchName As String))
        For Each requestedRead In connector.Reads.Where(Function(x) x.Active)
            Dim requestdkname = requestedRead.refDKSName
            If Not String.IsNullOrEmpty(requestedRead.DKNewName) Then 'Overwrite
                requestdkname = requestedRead.DKNewName
            End If
            ExpectedDKNames.Add((requestedRead.refDKSName, requestdkname))
        Next

        Dim systemDKNames = _DatakonfigNameService.GetSystemCreatedDataKonfigs().Select(Function(x) x.sName)

        For Each returnedDK In NewReceivedDKs
            ' System-created names are compared against the remote name and skipped even if a
            ' read lists them.
            If systemDKNames.Contains(returnedDK.sName) Then Continue For 'System Created DK would be handled internally so skip it.

            ' When no read matches, FirstOrDefault on a tuple list returns a tuple of two
            ' Nothing strings rather than Nothing, which is why both fields are checked for
            ' empty below.
            Dim expectedDK = ExpectedDKNames.FirstOrDefault(Function(x) x.ReadDKRefName = returnedDK.sName)

            Dim dkInstance As clsDataKonfig = Nothing

            ' An unlisted datapoint is only taken when the connector reads all, and then under
            ' its own name.
            If Not expectedDK.ReadDKRefName.IsNullOrEmpty AndAlso Not expectedDK.DKMatchName.IsNullOrEmpty Then
                CacheInstance.NewDKCacheDictionary.TryGetValue(expectedDK.DKMatchName, dkInstance)
            Else
                If connector.IsReadAll Then
                    CacheInstance.NewDKCacheDictionary.TryGetValue(returnedDK.sName, dkInstance)
                End If
            End If

            If dkInstance Is Nothing Then Continue For

            Try
            Select Case dkInstance.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dkInstance, dkInstance.valuetyp, returnedDK.lastvalueupdate(True, DateTimeKind.Local), Integer.Parse(returnedDK.LastValue), 0, 0.0, "", True)
                Case clsDataKonfig.DataKonfigTyp._Bool
                    CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dkInstance, dkInstance.valuetyp, returnedDK.lastvalueupdate(True, DateTimeKind.Local), 0, Integer.Parse(returnedDK.LastValue), 0.0, "", True)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dkInstance, dkInstance.valuetyp, returnedDK.lastvalueupdate(True, DateTimeKind.Local), 0, 0, Double.Parse(returnedDK.LastValue, _WebsocketCulture), "", True)
                Case clsDataKonfig.DataKonfigTyp._String
                    CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dkInstance, dkInstance.valuetyp, returnedDK.lastvalueupdate(True, DateTimeKind.Local), 0, 0, 0.0, returnedDK.LastValue, True)
                Case clsDataKonfig.DataKonfigTyp._String
                    CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dkInstance, dkInstance.valuetyp, returnedDK.lastvalueupdate(True, DateTimeKind.Local), 0, 0, 0.0, returnedDK.LastValue, True)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    CacheInstance.xNetDB.SchreibeDataWert2DB_ByDataKonfig(dkInstance, dkInstance.valuetyp, returnedDK.lastvalueupdate(True, DateTimeKind.Local), 0, 0, 0.0, "", True, False, Nothing, DateTime.Parse(returnedDK.LastValue))
            End Select
            Catch ex As Exception
                LogError(ex)
            End Try
        Next
    End Sub

    Private Shared Function GetInitInfo(info As clsHostWebsocketConnector) As clsWSInitInfo
        Dim _InitInfo = New clsWSInitInfo With {
            .targetIP = info.Target,
            .targetPort = info.Port,
            .targetChannel = info.Channel,
            .networkname = info.Network,
            .isRemoteConnection = info.IsRemoteConnection,
            .forceRouterConnection = info.ForceRouter
        }
        Return _InitInfo
    End Function

    Private Sub RequestConfigIfNeeded(info As Simon_MobileAppWebsocketVBHandler.clsWebsocketConnectorMatch)
        If info.IsReadAny = False Then Exit Sub 'No DKs set to be read.
        LogInfo($"{SystemName} Requesting DKs for {info.sName}")
        ' The request is the same for every reading connector; which returned datapoints are
        ' kept is decided when the reply arrives in
        ' HandleRequestDKsCompRequestReturnCreatedDKs.
        Dim requestmethod = SiMonWebsocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(info.WebsocketClient.GetActiveClient.WebSocketServiceID, "requestdkscomp", "*", "", "v",, info.WebsocketClient.GetWSBase)
        info.WebsocketClient.SendWebSocket(requestmethod)
    End Sub

    Private Sub SendConfigIfNeeded(info As Simon_MobileAppWebsocketVBHandler.clsWebsocketConnectorMatch)
        If info.IsWriteAny = False Then Exit Sub 'No DKs set to be sent
        Dim CacheIntance = HostCacheInstance

        LogInfo($"{SystemName} Sending DKs to {info.sName}")

        Dim writeAll = info.IsWriteAll

        Dim allowSendDKs = _DatakonfigNameService.GetSystemCreatedDataKonfigs().Select(Function(x) x.sName)
        For Each cNewDK In CacheIntance.NewDKCacheDictionary.Values
            ' Names in this list are never sent, whatever the write entries say.
            If allowSendDKs.Contains(cNewDK.sName) Then Continue For 'A system created DK that should be handled internally
            ' Writes are matched by the local name and sent under DKNewName when one is set,
            ' e.g. local Temp1 with DKNewName Site1_Temp1 is sent as "Site1_Temp1|<value>".
            Dim matchingConnectorWriteDK = info.Writes.FirstOrDefault(Function(x) x.Active = True AndAlso x.refDKSName = cNewDK.sName)

            Dim sendDKName = cNewDK.sName
            If Not matchingConnectorWriteDK Is Nothing Then
                If Not String.IsNullOrEmpty(matchingConnectorWriteDK.DKNewName) Then
                    sendDKName = matchingConnectorWriteDK.DKNewName
                End If
            Else
                ' With write-all, datapoints without an active write entry are still sent,
                ' under their own name.
                If writeAll = False Then Continue For 'Dk is not in the connector write list ,and write all is disabled
            End If

            Dim writeDKMethod = SiMonWebsocketJObjectHelpers.GenerateJObjectForSiMonWebsocket(String.Empty, "PostDK", $"{sendDKName}|{cNewDK.LastValue}", "", "d", , , True, cNewDK.valuetyp = clsDataKonfig.DataKonfigTyp._String OrElse cNewDK.valuetyp = clsDataKonfig.DataKonfigTyp._String)
            info.WebsocketClient.SendWebSocket(writeDKMethod)
        Next
    End Sub

#Region "ModuleLoadAndUnload"
    Public Overrides Async Function LoadModuleAsync(ByVal ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Base Unload Function which should be called by unload.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ByVal ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function
#End Region

End Class
