Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports FirebirdSql.Data.FirebirdClient
Imports System.IO.BACnet
Imports System.IO.BACnet.Serialize
Imports System.IO.BACnet.Storage
Imports SiMon_Classes
Imports SiMon_Common.Extensions


Partial Public Class IO_BACnetModule
    Inherits SiMonModuleBase

    ''' <summary>
    ''' Only hands the cache to the base class. All BACnet setup is deferred to CopiedLoad, which
    ''' LoadModuleAsync runs.
    ''' </summary>
    Public Sub New(ByVal cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)

    End Sub

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.IO_BACnet
    Public Overrides Property InitOrderNumber As Long = 18
    Public Overrides Property ShutDownOrderNumber As Long = 3
    Public Overrides Property SystemName As String = "[BACnet]"

#Region "IO_Server"


    ' BACNet Scanner 

    Private Class clsBacnetDeviceLine
        ''' <summary>
        ''' One client transport, together with the remote devices that answered on it.
        ''' BACnetClientTransports maps each BacnetClient to its line, so callbacks that receive the
        ''' client as sender can find their line again.
        ''' </summary>
        Public Line As BacnetClient
        ''' <summary>
        ''' Address and device-id pairs recorded by OnIam. A pair already in this list is ignored,
        ''' so a device that keeps sending I-Am is scanned by getObjectList only once per load.
        ''' </summary>
        Public Devices As New List(Of KeyValuePair(Of BacnetAddress, UInteger))
        ''' <summary>
        ''' Empty means the line broadcasts Who-Is. A non-empty value makes CopiedLoad and the
        ''' Who-Is timer register the line as a foreign device with this host and send a remote
        ''' Who-Is there instead.
        ''' </summary>
        Public BBMD As String = ""

        Public Sub New(ByVal comm As BacnetClient)
            Me.Line = comm
        End Sub
    End Class

    Private Class Subscription
        ''' <summary>
        ''' Describes one subscription held on a remote object. is_active_subscription True means a
        ''' COV subscription that the refresh timer renews and unload cancels. False means a polling
        ''' thread feeds values instead.
        ''' </summary>
        Public comm As BacnetClient
        Public adr As BacnetAddress
        Public device_id As BacnetObjectId
        Public object_id As BacnetObjectId
        ''' <summary>
        ''' Same text as the key in BACnetClient_subscription_list and as the subKey written into
        ''' the matching configuration entry. The polling loop exits once this key is gone from the
        ''' list.
        ''' </summary>
        Public sub_key As String
        ''' <summary>
        ''' Sent as the subscriber process identifier in SubscribeCOVRequest. A device echoes it in
        ''' its notifications, and OnCOVNotification rebuilds the key from it.
        ''' </summary>
        Public subscribe_id As UInteger
        Public is_active_subscription As Boolean = True

        Public Sub New(ByVal comm As BacnetClient, ByVal adr As BacnetAddress, ByVal device_id As BacnetObjectId, ByVal object_id As BacnetObjectId, ByVal sub_key As String, ByVal subscribe_id As UInteger)
            Try
                Me.comm = comm
                Me.adr = adr
                Me.device_id = device_id
                Me.object_id = object_id
                Me.sub_key = sub_key
                Me.subscribe_id = subscribe_id
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private Class ServerSubscription
        ''' <summary>
        ''' A COV subscription that a remote client placed on an object of the local server storage.
        ''' Entries are grouped per monitored object in myBACnetServerSubscriptions and notified
        ''' from ServerChangeOfValueOverride.
        ''' </summary>
        Public reciever As BacnetClient
        Public reciever_address As BacnetAddress
        Public subscriberProcessIdentifier As UInteger
        Public monitoredObjectIdentifier As BacnetObjectId
        Public monitoredProperty As BacnetPropertyReference
        Public issueConfirmedNotifications As Boolean
        ''' <summary>
        ''' Requested lifetime in seconds, where 0 means no expiry. ServerHandleSubscriptionRequest
        ''' overwrites it and resets start when the same subscriber renews.
        ''' </summary>
        Public lifetime As UInteger
        Public start As DateTime
        Public covIncrement As Single

        Public Sub New(ByVal reciever As BacnetClient, ByVal reciever_address As BacnetAddress, ByVal subscriberProcessIdentifier As UInteger, ByVal monitoredObjectIdentifier As BacnetObjectId, ByVal [property] As BacnetPropertyReference, ByVal issueConfirmedNotifications As Boolean, ByVal lifetime As UInteger, ByVal covIncrement As Single)
            Me.reciever = reciever
            Me.reciever_address = reciever_address
            Me.subscriberProcessIdentifier = subscriberProcessIdentifier
            Me.monitoredObjectIdentifier = monitoredObjectIdentifier
            monitoredProperty = [property]
            Me.issueConfirmedNotifications = issueConfirmedNotifications
            Me.lifetime = lifetime
            start = DateTime.Now
            Me.covIncrement = covIncrement
        End Sub

        ''' <summary>
        ''' Returns 0 for lifetime 0, the seconds left while alive, and -1 once expired. Example:
        ''' lifetime 600 with 250 s elapsed gives 350, and with 700 s elapsed gives -1.
        ''' ServerRemoveOldSubscriptions deletes only on -1, so entries with lifetime 0 stay until
        ''' cancelled.
        ''' </summary>
        Public Function GetTimeRemaining() As Integer
            If lifetime = 0 Then
                Return 0
            Else
                Dim elapsed As UInteger = CUInt((DateTime.Now - start).TotalSeconds)
                If lifetime > elapsed Then
                    Return CInt(lifetime - elapsed)
                Else
                    Return -1
                End If
            End If
        End Function
    End Class

    ''' <summary>
    ''' Who-Is period in seconds. It becomes 300000 ms in CopiedLoad.
    ''' </summary>
    Private Const TimerWhoIsInSeconds As Integer = 300
    ''' <summary>
    ''' Used both as the lifetime requested in every COV subscribe and foreign-device registration,
    ''' and as the refresh timer period, so renewals are sent every 600 s.
    ''' </summary>
    Private Const lifetimeBACNetSubscription As Integer = 600 'COV Sub Lifetime in Seconds
    ''' <summary>
    ''' Polling period in seconds, used when a COV subscription was wanted (interval 0) but the
    ''' device refused it.
    ''' </summary>
    Private Const defaultPollingInterval As Integer = 10
    Private myTimerBACnetWhoIs As New Timers.Timer
    Private myTimerBACrefreshSubscriptions As New Timers.Timer
    Private myTimerBACnetServerIam As New Timers.Timer

    ''' <summary>
    ''' Filled only in CopiedLoad. OnIam returns early for any sender that is not a key here, which
    ''' keeps the server client out of device scanning.
    ''' </summary>
    Private BACnetClientTransports As New Dictionary(Of BacnetClient, clsBacnetDeviceLine) 'list of devicelines with device added on IAM
    ''' <summary>
    ''' Keyed by sub_key and used as its own SyncLock object by CreateSubscription, the refresh
    ''' timer and the polling threads. Removing a key stops that key's polling thread at its next
    ''' cycle.
    ''' </summary>
    Private BACnetClient_subscription_list As New Dictionary(Of String, Subscription)
    ''' <summary>
    ''' Passed into AddObjectListOneByOneAsync, which stops reading once this value differs from the
    ''' one it was started with.
    ''' </summary>
    Private AsyncRequestId As Integer = 0
    ''' <summary>
    ''' Grows by one per CreateSubscription call and supplies both the subscribe id and the last
    ''' part of the subscription key.
    ''' </summary>
    Private m_next_subscription_id As Integer
    ''' <summary>
    ''' Write-through entries created by getObjectList. Each one is attached to a data point's
    ''' ValueChanged event and detached in CopiedUnLoad.
    ''' </summary>
    Private BACnetClientWriteEntries As New List(Of clsBACnetClientWriteElement)

    Private myBACnetServer As BacnetClient
    ''' <summary>
    ''' Default server port. SetBACnetServerPortAndHandler replaces it from the BACnetServerPort
    ''' setting and falls back to 47808 when the setting parses to 0.
    ''' </summary>
    Private myBACnetServerPort As Integer = 47808
    ''' <summary>
    ''' Read from BACnetServerUsePortExclusive. Only the value 1 selects the exclusive-port
    ''' transport.
    ''' </summary>
    Private myBACnetServerUsePortExclusive As Integer
    Private myBACnetServerSendIam As Integer = 0
    ''' <summary>
    ''' Each entry is three parts separated by semicolons. The first and third parts become the peer
    ''' IP and port, and the second part is passed as the address argument of AddBBMDPeer.
    ''' </summary>
    Private myBACnetServerBBMD As New List(Of String) 'Ip;Ip;Port
    Private myBACnetServerUDPtransport As BacnetIpUdpProtocolTransport
    Private myBACnetServerStorage As DeviceStorage
    ''' <summary>
    ''' Server-side COV subscribers per monitored object. The list for an object is removed when it
    ''' becomes empty, so ContainsKey means at least one subscriber.
    ''' </summary>
    Private myBACnetServerSubscriptions As New Dictionary(Of BacnetObjectId, List(Of ServerSubscription))
    ''' <summary>
    ''' Guards myBACnetServerSubscriptions in the COV subscribe and change-of-value handlers. The
    ''' read, write and Who-Has handlers lock the storage object instead.
    ''' </summary>
    Private myBACnetServerlockObject As New Object
    ''' <summary>
    ''' Set as the server client's VendorId. OnIam compares incoming I-Am messages against it to
    ''' recognise the module's own server.
    ''' </summary>
    Private myDefaultVendorID As Integer = 9999

#End Region


    ''' <summary>
    ''' Runs the synchronous load on the thread pool. It returns success regardless, because
    ''' CopiedLoad catches and logs its own exceptions.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ByVal ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Runs CopiedUnLoad on the thread pool and reports success, since CopiedUnLoad also handles
    ''' its own exceptions.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ByVal ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Order matters. Configuration is read first, then the server is built from the
    ''' server-property list, then one client line per configured transport is created, and finally
    ''' the timers are started and a first Who-Is is sent.
    ''' </summary>
    Private Sub CopiedLoad()
        Dim myCache As clsCache
        Try
            myCache = HostCacheInstance
            Dim myBACnetTransport As clsBACnetTransport
            LogInfoForHostStartUpAndPush($"{SystemName} init")


            ' Reloads all three configuration lists. SetBACnetServerInit and the client loop below
            ' read them, so this must run before both.
            readBACnetfromDB()
            BACnetClientTransports.Clear()


            ' Starts the server before the client lines. OnIam can then already compare device ids
            ' against the server storage to skip the module's own I-Am.
            SetBACnetServerInit()


            For Each myBACnetTransport In myCache.ConfigBACnetTransport_Collect
                Dim BACnet_comm As BacnetClient
                ' Without a configured local IP the transport is created with an empty endpoint
                ' string. Otherwise it binds to the given address. Both use port 47808, a 1000 ms
                ' timeout and 3 retries.
                If String.IsNullOrEmpty(myBACnetTransport.localIP) Then
                    BACnet_comm = New BacnetClient(New BacnetIpUdpProtocolTransport(47808, False, True, 1472, ""), 1000, 3)
                Else
                    BACnet_comm = New BacnetClient(New BacnetIpUdpProtocolTransport(47808, False, True, 1472, myBACnetTransport.localIP), 1000, 3)
                End If


                Dim myClientLine As New clsBacnetDeviceLine(BACnet_comm)
                myClientLine.BBMD = myBACnetTransport.BBMD
                BACnetClientTransports.Add(BACnet_comm, myClientLine)
                ' Foreign-device registration with the BBMD, repeated by the Who-Is timer with the
                ' same lifetime so it does not lapse.
                If Not String.IsNullOrEmpty(myBACnetTransport.BBMD) Then
                    BACnet_comm.RegisterAsForeignDevice(myBACnetTransport.BBMD, lifetimeBACNetSubscription)
                End If

                ' OnIam triggers object scanning and subscriptions. OnCOVNotification turns
                ' incoming values into database writes. Who-Is and event notifications are
                ' received but ignored.
                AddHandler BACnet_comm.OnWhoIs, AddressOf OnWhoIsIgnore
                AddHandler BACnet_comm.OnIam, AddressOf OnIam
                AddHandler BACnet_comm.OnCOVNotification, AddressOf OnCOVNotification
                AddHandler BACnet_comm.OnEventNotify, AddressOf OnEventNotify

                If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                    LogInfoForHostStartUpAndPush($"{SystemName} starting transport: {myBACnetTransport.sname} ({myBACnetTransport.port})")
                End If

                ' Starts receiving. Handlers are attached before this so no early I-Am is missed.
                BACnet_comm.Start()

            Next
            If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                LogInfoForHostStartUpAndPush($"{SystemName} count properties: {myCache.ConfigBACnetProperty_Collect.Count}")
            End If

            ' 300 s becomes 300000 ms for the timer.
            myTimerBACnetWhoIs.Interval = New TimeSpan(0, 0, TimerWhoIsInSeconds).TotalMilliseconds
            AddHandler myTimerBACnetWhoIs.Elapsed, AddressOf myBACnetTimerWhoIs_tick
            myTimerBACrefreshSubscriptions.Interval = New TimeSpan(0, 0, lifetimeBACNetSubscription).TotalMilliseconds
            AddHandler myTimerBACrefreshSubscriptions.Elapsed, AddressOf myBACnetTimerrefreshSubscriptions_tick
            ' Timers run only when at least one client line exists. Without lines there is nothing
            ' to discover or renew.
            If BACnetClientTransports.Count > 0 Then
                myTimerBACnetWhoIs.Start()
                myTimerBACrefreshSubscriptions.Start()
            Else
                If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                    LogInfoForHostStartUpAndPush($"{SystemName} no devices")
                End If

            End If

            ' Sends the first Who-Is immediately instead of waiting one full timer period.
            myBACnetTimerWhoIs_tick(Nothing, Nothing)
            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tears down the server first, in an inner Try whose failures are swallowed so the client
    ''' cleanup below still runs. Then remote COV subscriptions are cancelled, clients are disposed
    ''' and the shared lists are cleared.
    ''' </summary>
    Private Sub CopiedUnLoad()
        Try
            LogInfo($"{SystemName} Unloading")

            Try

                ' Stops periodic I-Am before the server client is disposed.
                myTimerBACnetServerIam.Stop()
                RemoveHandler myTimerBACnetServerIam.Elapsed, AddressOf myBACnetTimerServerIam_tick


                'clear DK Handler

                For Each myWriteEntry In BACnetClientWriteEntries
                    RemoveHandler myWriteEntry.myDK.ValueChanged, AddressOf myWriteEntry.WriteScalar
                    myWriteEntry = Nothing
                Next

                BACnetClientWriteEntries.Clear()

                ' Detaches request handlers, then disposes the transport and client and drops the
                ' references, so a later load builds a fresh server.
                If myBACnetServer IsNot Nothing Then
                    RemoveHandler myBACnetServer.OnWhoIs, AddressOf ServerWhoIsHandler
                    RemoveHandler myBACnetServer.OnWhoHas, AddressOf ServerWhoHasHandler
                    RemoveHandler myBACnetServer.OnReadPropertyRequest, AddressOf ServerReadPropertyRequestHandler
                    RemoveHandler myBACnetServer.OnWritePropertyRequest, AddressOf ServerWritePropertyRequestHandler
                    CType(myBACnetServer.Transport, IDisposable).Dispose()
                    myBACnetServer.Dispose()
                    myBACnetServer = Nothing
                    myBACnetServerUDPtransport.Dispose()
                    myBACnetServerUDPtransport = Nothing
                End If
                If myBACnetServerStorage IsNot Nothing Then
                    RemoveHandler myBACnetServerStorage.ReadOverride, AddressOf ServerReadOverride
                    RemoveHandler myBACnetServerStorage.ChangeOfValue, AddressOf ServerChangeOfValueOverride
                    myBACnetServerStorage = Nothing
                End If

            Catch ex As Exception
            End Try


            ' Timers stop before subscriptions are cancelled so no refresh tick renews one that is
            ' being removed.
            myTimerBACnetWhoIs.Stop()
            myTimerBACrefreshSubscriptions.Stop()

            ' Cancels only active COV subscriptions. Polling entries need no message to the device
            ' and end when the list is cleared below.
            For Each mySubscription In BACnetClient_subscription_list
                Try
                    If mySubscription.Value.is_active_subscription = True Then


                        ' Same call as the refresh timer but with True as the fourth argument.
                        ' That argument is the cancel flag, so the device drops the subscription.
                        Dim myResult = mySubscription.Value.comm.SubscribeCOVRequest(mySubscription.Value.adr, mySubscription.Value.object_id, mySubscription.Value.subscribe_id, True, False, lifetimeBACNetSubscription, 0)
                        If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                            LogInfo($"{SystemName} unsubscribe " & mySubscription.Value.sub_key & ":" & myResult)
                        End If


                    End If



                Catch ex As Exception

                End Try
            Next
            ' Disposing each client closes its transport. Errors per client are ignored so the
            ' remaining ones are still disposed.
            For Each btCD In BACnetClientTransports
                Dim client = btCD.Key
                Try
                    client.Dispose()

                Catch ex As Exception
                End Try
            Next

            ' Clearing the list makes each polling thread return at its next ContainsKey check.
            BACnetClient_subscription_list.Clear()
            BACnetClientTransports.Clear()

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Replaces the cached transport, client-property and server-property lists with fresh database
    ''' results. A Nothing result leaves the list empty. BBMD peers for the server come from system
    ''' entries named BACnetServerBBMD.
    ''' </summary>
    Private Sub readBACnetfromDB()
        Dim myCache = HostCacheInstance
        Dim fbReader As FbDataReader = Nothing
        Dim fbCommand As FbCommand = Nothing
        Try


            'BACnet
            myCache.ConfigBACnetTransport_Collect.Clear()
            ' Each list is cleared before reading, so a failed read leaves it empty rather than
            ' holding stale entries.
            Dim mylist As ObservableCollection(Of clsBACnetTransport) = myCache.xNetDB.readConfigBACnetTransportfromDB

            If mylist IsNot Nothing Then
                myCache.ConfigBACnetTransport_Collect.AddRange(mylist)
            End If

            myCache.ConfigBACnetProperty_Collect.Clear()
            ' The argument True is passed through to the database layer unchanged.
            Dim mylist2 As ObservableCollection(Of clsBACnetProperty) = myCache.xNetDB.readConfigBACnetPropfromDB(True)
            If mylist2 IsNot Nothing Then
                myCache.ConfigBACnetProperty_Collect.AddRange(mylist2)
            End If

            myCache.ConfigBACnetServerProperty_Collect.Clear()
            Dim mylist3 As ObservableCollection(Of clsBACnetServerProperty) = myCache.xNetDB.readConfigBACnetServerPropfromDB()
            If mylist3 IsNot Nothing Then
                myCache.ConfigBACnetServerProperty_Collect.AddRange(mylist3)
            End If

            ' Every system entry with this name adds its text as one BBMD entry in the three-part
            ' format parsed by SetBACnetServerBBMD.
            For Each BACNETServerBBMDAdress In From x In myCache.CachedXNSystem Where x.BEZ = "BACnetServerBBMD"

                myBACnetServerBBMD.Add(BACNETServerBBMDAdress.WERTTEXT)
            Next

        Catch ex As Exception
            LogError(ex)
        Finally
            myCache.xNetDB.ReleaseDBObjects(fbCommand?.Connection, fbCommand, fbReader)
        End Try

    End Sub


#Region "IO_BACnetServer"


    ''' <summary>
    ''' Links one local data point to a writable object on a remote device. getObjectList attaches
    ''' WriteScalar to the data point's ValueChanged event, so each local change is pushed to the
    ''' device.
    ''' </summary>
    Public Class clsBACnetClientWriteElement
        Public Property myBACnetClient As BacnetClient
        Public Property myDevice As BacnetAddress
        Public Property myDK As clsDataKonfig
        Public Property myBacnetObjectId As BacnetObjectId

        ''' <summary>
        ''' Builds the value from the data point's last value and writes it to the object's present
        ''' value. The request's success flag is returned.
        ''' </summary>
        Public Function WriteScalar() As Boolean
            Dim bval As BacnetValue
            ' Multi-state values are written as unsigned integers, for example a last value of 3
            ' becomes 3UI. Every other object type gets a Single, so 21.5 is sent as a real.
            Select Case myBacnetObjectId.Type
                Case BacnetObjectTypes.OBJECT_MULTI_STATE_VALUE

                    bval = New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, Convert.ToUInt32(myDK.LastValue))
                Case Else


                    ' Convert.ToSingle throws for text that is not numeric. The exception then
                    ' leaves WriteScalar.
                    bval = New BacnetValue(Convert.ToSingle(myDK.LastValue))
            End Select

            Return myBACnetClient.WritePropertyRequest(myDevice, myBacnetObjectId, BacnetPropertyIds.PROP_PRESENT_VALUE, New BacnetValue() {bval})
        End Function

    End Class


    ''' <summary>
    ''' Builds the local BACnet server only when server properties are configured; otherwise the
    ''' server stays Nothing. Storage and handlers come first, then device and data-point objects,
    ''' the object list, transport and handlers, Start, BBMD peers, one immediate I-Am and the
    ''' periodic I-Am timer.
    ''' </summary>
    Private Sub SetBACnetServerInit()
        Dim myCache As clsCache = HostCacheInstance

        ' With no server properties the server stays Nothing. The unload checks and the I-Am tick
        ' test for that.
        If myCache.ConfigBACnetServerProperty_Collect.Count > 0 Then
            ' ReadOverride answers some reads live from the data points, and ChangeOfValue
            ' forwards storage writes to COV subscribers. Both are attached before any object is
            ' written.
            myBACnetServerStorage = New DeviceStorage
            AddHandler myBACnetServerStorage.ReadOverride, AddressOf ServerReadOverride
            AddHandler myBACnetServerStorage.ChangeOfValue, AddressOf ServerChangeOfValueOverride


            'add DeviceProperties to BACnetServer
            SetBACnetServerDeviceProperties()

            'add Datenpunkte to BACnetServer
            SetBACnetServerDatenpunkte()

            'add ObjectList to Device object
            Dim device_obj_id = New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, myBACnetServerStorage.DeviceId)

            ' Written after the device and data-point objects exist, so the snapshot list contains
            ' all of them. The last argument True creates the property if missing.
            myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_OBJECT_LIST, 0, GetServerObjectListAll, True)

            ' The transport and client are created only here, after the storage is complete, so
            ' requests arriving on Start find all objects.
            SetBACnetServerPortAndHandler()

            myBACnetServer.Start()
            If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                LogInfoForHostStartUpAndPush($"{SystemName} Server started on {modNetwork.GetLocalIPv4Addresses(myCache.BindingIPs)(0)}:{myBACnetServerPort} with {myBACnetServerStorage.Objects.Count} objects")
                LogInfoForHostStartUpAndPush($"{SystemName} Server DeviceID:{myBACnetServerStorage.DeviceId} DeviceName:{myBACnetServerStorage.DeviceName}")
            End If

            ' Runs after Start. It is skipped when the transport has no Bvlc object.
            SetBACnetServerBBMD()

            ' Announces the server once right away. SetBACnetServerIamRefresh only adds
            ' repetitions when a period is configured.
            myBACnetTimerServerIam_tick(Nothing, Nothing)

            SetBACnetServerIamRefresh()
        End If
    End Sub

    ''' <summary>
    ''' Creates the device object in storage. The id and name come from system settings with fixed
    ''' fallbacks, and the remaining device properties are fixed values, each written with
    ''' addIfNotExists True.
    ''' </summary>
    Private Sub SetBACnetServerDeviceProperties()
        Dim myCache As clsCache = HostCacheInstance

        'DeviceID
        If myCache.CachedXNSystem.Select(Function(x) x.BEZ).Contains("BACnetDeviceID") Then
            ' A present but unparsable BACnetDeviceID falls back to 110277, the same value used
            ' when the setting is missing.
            Dim myBACnetServerDeviceID As Integer
            If Integer.TryParse(myCache.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "BACnetDeviceID").WERTTEXT, myBACnetServerDeviceID) = False Then
                myBACnetServerStorage.DeviceId = 110277
            Else
                myBACnetServerStorage.DeviceId = CUInt(myBACnetServerDeviceID)
            End If
        Else
            myBACnetServerStorage.DeviceId = 110277
        End If

        'DeviceName
        If myCache.CachedXNSystem.Select(Function(x) x.BEZ).Contains("BACnetDeviceName") Then
            ' Takes the text of the first entry with this name. Later duplicates are ignored.
            myBACnetServerStorage.DeviceName = myCache.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "BACnetDeviceName").WERTTEXT
        Else
            myBACnetServerStorage.DeviceName = "SiMon"

        End If

        ' Object id of the server's device object. The same id is used for every property written
        ' below.
        Dim device_obj_id = New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, myBACnetServerStorage.DeviceId)
        device_obj_id.Type = BacnetObjectTypes.OBJECT_DEVICE


        ' The identifier is written as text built from the device id, for example 110277 gives
        ' OBJECT_DEVICE:110277.
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_OBJECT_IDENTIFIER, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID, $"OBJECT_DEVICE:{myBACnetServerStorage.DeviceId}")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_OBJECT_NAME, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, $"{myBACnetServerStorage.DeviceName}")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_OBJECT_TYPE, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, BacnetObjectTypes.OBJECT_DEVICE)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_SYSTEM_STATUS, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, "0")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_VENDOR_NAME, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "xNet GmbH")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_VENDOR_IDENTIFIER, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, 9999)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_MODEL_NAME, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "SiMon")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_FIRMWARE_REVISION, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "1.1")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_APPLICATION_SOFTWARE_VERSION, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, $"{HostSettings.GlobalVersionNumber}")
                                                             }, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_LOCATION, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "where all begins")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_DESCRIPTION, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "SiMon Scada System")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_PROTOCOL_VERSION, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, 1)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_PROTOCOL_REVISION, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, 14)}, True)
        ' Bit strings for supported services and object types are built by the helper functions
        ' below. ServerReadOverride recomputes the object types on each read.
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_PROTOCOL_SERVICES_SUPPORTED, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING, GetServerProtocolServicesSupported)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_PROTOCOL_OBJECT_TYPES_SUPPORTED, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING, GetServerObjectTypesSupported)}, True)
        ' Restart and restore time, local time and date are taken once at initialisation and are
        ' not updated afterwards.
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_TIME_OF_DEVICE_RESTART, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_TIMESTAMP, DateTime.Now)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_LAST_RESTORE_TIME, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_TIMESTAMP, DateTime.Now)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_PROFILE_NAME, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "SiMon BACNet Server")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_MAX_APDU_LENGTH_ACCEPTED, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, "1476")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_SEGMENTATION_SUPPORTED, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, "3")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_MAX_SEGMENTS_ACCEPTED, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, "1")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_LOCAL_TIME, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME, DateTime.Now)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_LOCAL_DATE, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE, DateTime.Now)}, True)
        ' Offset of local time to UTC in minutes, for example 60 for a zone one hour ahead.
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_UTC_OFFSET, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT, TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow).TotalMinutes)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_APDU_SEGMENT_TIMEOUT, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, "3000")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_APDU_TIMEOUT, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, "3000")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_NUMBER_OF_APDU_RETRIES, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, "3")}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_DEVICE_ADDRESS_BINDING, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL, Nothing)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_DATABASE_REVISION, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, 1)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_PROTOCOL_CONFORMANCE_CLASS, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, 2)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_STATUS_FLAGS, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING, GetStatusFlagsOK)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_RELIABILITY, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, BacnetReliability.RELIABILITY_NO_FAULT_DETECTED)}, True)
        myBACnetServerStorage.WriteProperty(device_obj_id, BacnetPropertyIds.PROP_EVENT_STATE, 0,
                                            New BacnetValue() {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, BacnetEventStates.EVENT_STATE_NORMAL)}, True)

    End Sub

    ''' <summary>
    ''' Turns each configured server property into a storage object. Instances are numbered from 0
    ''' in list order and stored back on the configuration entry. Analog and binary objects get a
    ''' present value converted from the data point and a ValueChanged handler that keeps storage
    ''' current.
    ''' </summary>
    Private Sub SetBACnetServerDatenpunkte()
        Dim myCache As clsCache = HostCacheInstance
        ' Starts at 0 and grows across all object types. For properties AI, BI, AI the instances
        ' are 0, 1 and 2, so an instance alone identifies a configuration entry, which the read,
        ' write and change handlers rely on.
        Dim PropertyNumber As Integer
        For Each myBACNetserverDP As clsBACnetServerProperty In myCache.ConfigBACnetServerProperty_Collect
            Dim objID As New BacnetObjectId(myBACNetserverDP.ObjectType, PropertyNumber)
            ' Stored back on the entry, because the change handlers and ServerReadOverride look
            ' objects up by this instance.
            myBACNetserverDP.instance = PropertyNumber
            myBACNetserverDP.ObjectType = myBACNetserverDP.ObjectType
            PropertyNumber += 1

            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_OBJECT_IDENTIFIER, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID, objID)}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_OBJECT_NAME, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, myBACNetserverDP.Key)}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_OBJECT_TYPE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, myBACNetserverDP.ObjectType)}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_DESCRIPTION, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, myBACNetserverDP.myDK.bez)}, True)
            'hier unterscheidung analog binary - da reicht nicht der ObjectType - also objectype aus myBACnetserverDP uas dem im DK selbst
            If myBACNetserverDP.ObjectType = BacnetObjectTypes.OBJECT_ANALOG_INPUT OrElse myBACNetserverDP.ObjectType = BacnetObjectTypes.OBJECT_ANALOG_OUTPUT OrElse myBACNetserverDP.ObjectType = BacnetObjectTypes.OBJECT_ANALOG_VALUE Then
                If HostSettings.DebugBACnet = True Then
                    LogInfo($"{SystemName} adding analog Prop_Present_Value for {objID}={myBACNetserverDP.myDK.sName}")
                End If

                ' Analog objects use REAL for numeric points and UNSIGNED_INT for integer and
                ' boolean points. Other value types get no present value and are only logged.
                Select Case myBACNetserverDP.myDK.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Numeric

                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL, myBACNetserverDP.myDK.lastvaluenumeric(True, 1))}, True)

                    Case clsDataKonfig.DataKonfigTyp._Integer
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, myBACNetserverDP.myDK.lastvalueint(True, 1))}, True)
                    Case clsDataKonfig.DataKonfigTyp._Bool

                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, myBACNetserverDP.myDK.lastvaluebool(True, 1))}, True)

                    Case Else
                        If HostSettings.DebugBACnet = True Then
                            LogInfo($"{SystemName} adding analog Prop_Present_Value failed")
                        End If
                End Select
                ' From now on every change of the data point rewrites the present value, so
                ' storage reads and COV notifications carry the new value.
                AddHandler myBACNetserverDP.myDK.ValueChanged, AddressOf ServerHandleDKValueChangedAnalog
            ElseIf myBACNetserverDP.ObjectType = BacnetObjectTypes.OBJECT_BINARY_INPUT OrElse myBACNetserverDP.ObjectType = BacnetObjectTypes.OBJECT_BINARY_OUTPUT Then
                If HostSettings.DebugBACnet = True Then
                    LogInfo($"{SystemName} adding binary Prop_Present_Value for {objID}={myBACNetserverDP.myDK.sName}")
                End If

                ' Binary objects store a BOOLEAN that is True for any non-zero value, for example
                ' 2.5 becomes True and 0 becomes False.
                Select Case myBACNetserverDP.myDK.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Numeric

                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, myBACNetserverDP.myDK.lastvaluenumeric(True, 1) <> 0)}, True)

                    Case clsDataKonfig.DataKonfigTyp._Integer
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, myBACNetserverDP.myDK.lastvalueint(True, 1) <> 0)}, True)
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, myBACNetserverDP.myDK.lastvaluebool(True, 1) <> 0)}, True)
                    Case Else
                        If HostSettings.DebugBACnet = True Then
                            LogInfo($"{SystemName} adding digital Prop_Present_Value failed")
                        End If
                End Select
                ' Fixed texts and counters for binary objects. They are written only at
                ' initialisation.
                myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_INACTIVE_TEXT, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "set")}, True)
                myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_ACTIVE_TEXT, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, "unset")}, True)
                myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_POLARITY, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, CUInt(1))}, True)
                myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_CHANGE_OF_STATE_COUNT, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, CUInt(0))}, True)
                myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_ELAPSED_ACTIVE_TIME, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, CUInt(0))}, True)
                AddHandler myBACNetserverDP.myDK.ValueChanged, AddressOf ServerHandleDKValueChangedBoolean

            Else
                ' Types other than analog and binary get a NULL present value and no change
                ' handler.
                myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL, "")}, True)
                If HostSettings.DebugBACnet = True Then
                    LogInfo($"{SystemName} adding NULL Prop_Present_Value for {objID}")

                End If
            End If

            ' Common properties for every object. Units come from the data point's unit text via
            ' BACnetUnitIDfromDK.
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_OUT_OF_SERVICE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, False)}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_RELIABILITY, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, CUInt(0))}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_EVENT_STATE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, CUInt(0))}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_UNITS, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, CUInt(BACnetUnitIDfromDK(myBACNetserverDP.myDK)))}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_STATUS_FLAGS, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING, GetStatusFlagsOK)}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_ALL, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING, GetStatusFlagsOK)}, True)
            myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_DESCRIPTION, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, myBACNetserverDP.myDK.bez)}, True)

        Next
    End Sub


    ''' <summary>
    ''' Reads port and exclusive-port settings, builds the UDP transport on the first local IPv4
    ''' address from the binding list, creates the server client with the module vendor id and
    ''' attaches all server request handlers.
    ''' </summary>
    Private Sub SetBACnetServerPortAndHandler()
        Dim myCache As clsCache = HostCacheInstance
        If myCache.CachedXNSystem.Select(Function(x) x.BEZ).Contains("BACnetServerPort") Then
            ' TryParse sets the port to 0 when the text is not a number, so the next line also
            ' covers unparsable settings. For example "abc" becomes 0 and then 47808.
            Integer.TryParse(myCache.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "BACnetServerPort").WERTTEXT, myBACnetServerPort)
        End If
        If myBACnetServerPort = 0 Then myBACnetServerPort = 47808

        If myCache.CachedXNSystem.Select(Function(x) x.BEZ).Contains("BACnetServerUsePortExclusive") Then
            Integer.TryParse(myCache.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "BACnetServerUsePortExclusive").WERTTEXT, myBACnetServerUsePortExclusive)
        End If

        ' Only the value 1 sets the transport's second constructor argument to True. Any other
        ' value, or a missing setting, uses False.
        If myBACnetServerUsePortExclusive = 1 Then

            If HostSettings.DebugBACnet = True Then
                LogInfoForHostStartUpAndPush($"{SystemName} Server use port {myBACnetServerPort} exclusive")

            End If

            myBACnetServerUDPtransport = New BacnetIpUdpProtocolTransport(myBACnetServerPort, True, False, 1472, modNetwork.GetLocalIPv4Addresses(myCache.BindingIPs)(0).ToString())
        Else
            myBACnetServerUDPtransport = New BacnetIpUdpProtocolTransport(myBACnetServerPort, False, False, 1472, modNetwork.GetLocalIPv4Addresses(myCache.BindingIPs)(0).ToString())

        End If

        ' Timeout 1000 ms and 3 retries, as for the client lines.
        myBACnetServer = New BacnetClient(myBACnetServerUDPtransport, 1000, 3)
        ' The vendor id lets OnIam recognise this server's I-Am when it comes back through a
        ' client line.
        myBACnetServer.VendorId = CUShort(myDefaultVendorID)

        ' handle incoming events                    
        AddHandler myBACnetServer.OnWhoIs, AddressOf ServerWhoIsHandler
        ' The handlers must be attached before SetBACnetServerInit calls Start.
        AddHandler myBACnetServer.OnWhoHas, AddressOf ServerWhoHasHandler
        AddHandler myBACnetServer.OnReadPropertyRequest, AddressOf ServerReadPropertyRequestHandler
        AddHandler myBACnetServer.OnWritePropertyRequest, AddressOf ServerWritePropertyRequestHandler
        AddHandler myBACnetServer.OnSubscribeCOV, AddressOf ServerSubscriveCOVHandler
        AddHandler myBACnetServer.OnSubscribeCOVProperty, AddressOf ServerSubscribeCOVPropertyHandler

    End Sub
    ''' <summary>
    ''' Adds each server BBMD entry as a peer of the transport's BVLC layer. Empty entries and
    ''' entries with fewer than three parts are skipped.
    ''' </summary>
    Private Sub SetBACnetServerBBMD()
        If myBACnetServerUDPtransport IsNot Nothing AndAlso myBACnetServerUDPtransport.Bvlc IsNot Nothing Then

            For Each bbmdIpPort In myBACnetServerBBMD
                If String.IsNullOrEmpty(bbmdIpPort) Then
                Else
                    ' "A;B;P" splits into peer address A, second address B and port P. A and B
                    ' must parse as IP addresses and P as an integer, or the call throws.
                    Dim myBBMdPartner = bbmdIpPort.Split(";")
                    If myBBMdPartner.Count < 3 Then
                    Else
                        myBACnetServerUDPtransport.Bvlc.AddBBMDPeer(New Net.IPEndPoint(Net.IPAddress.Parse(myBBMdPartner(0)), CInt(myBBMdPartner(2))), Net.IPAddress.Parse(myBBMdPartner(1)))
                        If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                            LogInfoForHostStartUpAndPush($"{SystemName} Server added BBMD {bbmdIpPort}")
                        End If

                    End If

                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Reads BACnetSendIam as a period in seconds. Only a positive value starts the repeating I-Am
    ''' timer; 0 or unparsable text means only the single I-Am sent at initialisation.
    ''' </summary>
    Private Sub SetBACnetServerIamRefresh()
        Dim myCache As clsCache = HostCacheInstance
        If myCache.CachedXNSystem.Select(Function(x) x.BEZ).Contains("BACnetSendIam") Then

            If Integer.TryParse(myCache.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "BACnetSendIam").WERTTEXT, myBACnetServerSendIam) = False Then
                myBACnetServerSendIam = 0
            End If
        End If
        If myBACnetServerSendIam > 0 Then

            ' For example BACnetSendIam 60 gives a 60000 ms interval.
            myTimerBACnetServerIam.Interval = New TimeSpan(0, 0, myBACnetServerSendIam).TotalMilliseconds
            AddHandler myTimerBACnetServerIam.Elapsed, AddressOf myBACnetTimerServerIam_tick
            myTimerBACnetServerIam.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs on each value change of an analog-mapped data point. It rewrites the present value of
    ''' every server object mapped to a point with the same sName, using the same type mapping as
    ''' SetBACnetServerDatenpunkte.
    ''' </summary>
    Private Sub ServerHandleDKValueChangedAnalog(sender As Object, e As PropertyChangedEventArgs)

        Dim myDK As clsDataKonfig = CType(sender, clsDataKonfig)
        Dim myCache As clsCache = HostCacheInstance
        'change PROP_PRESENT_VALUE
        'get (First)objID 
        For Each myBACNetserverDP As clsBACnetServerProperty In myCache.ConfigBACnetServerProperty_Collect
            ' Matches by sName and does not stop at the first hit, so a point mapped to several
            ' objects updates them all.
            If myBACNetserverDP.myDK.sName = myDK.sName Then
                ' Rebuilds the object id from the type and the instance assigned at
                ' initialisation.
                Dim objID As New BacnetObjectId(CType(myBACNetserverDP.ObjectType, BacnetObjectTypes), CType(myBACNetserverDP.instance, UInt32))
                Select Case myBACNetserverDP.myDK.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL, myBACNetserverDP.myDK.lastvaluenumeric(True, 1))}, True)

                    Case clsDataKonfig.DataKonfigTyp._Integer
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, myBACNetserverDP.myDK.lastvalueint(True, 1))}, True)
                    Case clsDataKonfig.DataKonfigTyp._Bool
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, myBACNetserverDP.myDK.lastvaluebool(True, 1))}, True)

                End Select
                objID = Nothing
            End If
        Next


    End Sub

    ''' <summary>
    ''' Boolean counterpart of the analog handler. Every matching object gets a BOOLEAN present
    ''' value that is True for any non-zero value, for example an integer 5 becomes True.
    ''' </summary>
    Private Sub ServerHandleDKValueChangedBoolean(sender As Object, e As PropertyChangedEventArgs)

        Dim myDK As clsDataKonfig = CType(sender, clsDataKonfig)
        Dim myCache As clsCache = HostCacheInstance

        'change PROP_PRESENT_VALUE
        'get (First)objID 

        For Each myBACNetserverDP As clsBACnetServerProperty In myCache.ConfigBACnetServerProperty_Collect
            If myBACNetserverDP.myDK.sName = myDK.sName Then
                Dim objID As New BacnetObjectId(CType(myBACNetserverDP.ObjectType, BacnetObjectTypes), CType(myBACNetserverDP.instance, UInt32))
                Select Case myBACNetserverDP.myDK.valuetyp
                    Case clsDataKonfig.DataKonfigTyp._Numeric
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, myBACNetserverDP.myDK.lastvaluenumeric(True, 1) <> 0)}, True)

                    Case clsDataKonfig.DataKonfigTyp._Integer
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, myBACNetserverDP.myDK.lastvalueint(True, 1) <> 0)}, True)


                    Case clsDataKonfig.DataKonfigTyp._Bool
                        myBACnetServerStorage.WriteProperty(objID, BacnetPropertyIds.PROP_PRESENT_VALUE, 0, {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, myBACNetserverDP.myDK.lastvaluebool(True, 1) <> 0)}, True)
                End Select
                objID = Nothing
            End If
        Next


    End Sub


#End Region



#Region "IO_BACnetScanner"


    ''' <summary>
    ''' Answers Who-Is when the server device id lies inside the requested range, where -1 on either
    ''' side means no limit. For example, a range of 100 to 200 with device id 110277 gets no reply.
    ''' </summary>
    Private Sub ServerWhoIsHandler(sender As BacnetClient, adr As BacnetAddress, low_limit As Integer, high_limit As Integer)
        Try

            If low_limit <> -1 AndAlso myBACnetServerStorage.DeviceId < low_limit Then
                Return
            End If

            If high_limit <> -1 AndAlso myBACnetServerStorage.DeviceId > high_limit Then
                Return
            End If

            ' send response
            sender.Iam(myBACnetServerStorage.DeviceId, BacnetSegmentations.SEGMENTATION_BOTH, adr)
            ' The I-Am above goes to the requester's address through the client that received the
            ' request.
            If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} answering WhoIs to {adr}")
        Catch ex As Exception
            LogError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Answers Who-Has by object name or by object id with I-Have, which carries the device id, the
    ''' object id and its name. The first matching object ends the search.
    ''' </summary>
    Private Sub ServerWhoHasHandler(sender As BacnetClient, adr As BacnetAddress, low_limit As Integer, high_limit As Integer, ObjId As BacnetObjectId?, ObjName As String)
        Try

            ' If either limit is given, both are compared. A device id outside low to high gives
            ' no answer.
            If low_limit <> -1 OrElse high_limit <> -1 Then
                If myBACnetServerStorage.DeviceId < low_limit OrElse myBACnetServerStorage.DeviceId > high_limit Then
                    Return
                End If
            End If

            Dim myDeviceObjId As New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, myBACnetServerStorage.DeviceId)

            ' Locks the storage instance, the same lock the read and write handlers use.
            SyncLock myBACnetServerStorage
                If ObjName IsNot Nothing Then
                    For Each obj In myBACnetServerStorage.Objects
                        For Each propObj In obj.Properties
                            If propObj.Id = BacnetPropertyIds.PROP_OBJECT_NAME Then
                                If propObj.Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING Then
                                    ' Compares the first stored value of the object's name
                                    ' property with the requested name. Only character-string
                                    ' names are considered.
                                    If propObj.Value(0) = ObjName Then
                                        ' send response
                                        Dim objectID As New BacnetObjectId(obj.Type, obj.Instance)
                                        sender.IHave(myDeviceObjId, objectID, ObjName)
                                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} answered WhoHas with deviceid:{myDeviceObjId} objid:{objectID} name:{ObjName} to:{adr}")
                                        Return
                                    End If
                                End If
                            End If
                        Next
                    Next
                Else
                    ' Without a name the request carries an id. The reply uses the stored name of
                    ' that object, and an unknown id gets no reply.
                    Dim obj = myBACnetServerStorage.FindObject(ObjId.Value)
                    If obj IsNot Nothing Then
                        For Each propObj In obj.Properties
                            If propObj.Id = BacnetPropertyIds.PROP_OBJECT_NAME AndAlso propObj.Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING Then

                                ' send response
                                sender.IHave(myDeviceObjId, ObjId.Value, propObj.Value(0))
                                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} answered WhoHas with deviceid:{myDeviceObjId} objid:{ObjId} name:{propObj.Value(0)} to:{adr}")
                                Return
                            End If
                        Next
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A value of the server storage changed: every COV subscriber of that object is notified.
    ''' </summary>
    Private Sub ServerChangeOfValueOverride(sender As DeviceStorage, object_id As BacnetObjectId, property_id As BacnetPropertyIds, array_index As UInteger, value As IList(Of BacnetValue))
        ' Removes expired subscriptions first, so each remaining entry has a non-negative
        ' remaining time when it is converted to UInteger below; a -1 would make that conversion
        ' throw.
        Try
            SyncLock myBACnetServerlockObject
                ServerRemoveOldSubscriptions()
                ' Objects without subscribers return before reading all their properties.
                If Not myBACnetServerSubscriptions.ContainsKey(object_id) Then Return
                Dim vals As IList(Of BacnetPropertyValue) = Nothing
                ' All properties of the changed object are read fresh from the storage and sent
                ' together to each subscriber of that object.
                If Not sender.ReadPropertyAll(object_id, vals) Then Return
                For Each [sub] As ServerSubscription In myBACnetServerSubscriptions(object_id)
                    [sub].reciever.Notify([sub].reciever_address, [sub].subscriberProcessIdentifier, sender.DeviceId, object_id, CType([sub].GetTimeRemaining, UInteger), [sub].issueConfirmedNotifications, vals)
                Next
            End SyncLock
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

        ''' <summary>
        ''' Serves ReadProperty from the storage under the storage lock. Values read Good are
        ''' returned in a segment buffer sized by the requester's max segments. Any other status, or
        ''' an exception, becomes a device-class error response.
        ''' </summary>
        Private Sub ServerReadPropertyRequestHandler(sender As BacnetClient, adr As BacnetAddress, invokeId As Byte, objectId As BacnetObjectId, _Property As BacnetPropertyReference, maxSegments As BacnetMaxSegments)
        Try
            SyncLock myBACnetServerStorage
                Try
                    Dim value As IList(Of BacnetValue) = Nothing

                    ' The storage's ReadOverride handler may answer this read instead of the
                    ' stored value.
                    Dim status = myBACnetServerStorage.ReadProperty(objectId, CType(_Property.propertyIdentifier, BacnetPropertyIds), _Property.propertyArrayIndex, value)
                    If status = DeviceStorage.ErrorCodes.Good Then
                        sender.ReadPropertyResponse(adr, invokeId, sender.GetSegmentBuffer(maxSegments), objectId, _Property, value)
                        ' Logged on every successful read, independent of DebugBACnet.
                        LogInfo($"{SystemName} answered readpropertyrequest for object:{objectId} pi:{_Property.propertyIdentifier} value:{If(value.Count > 0, value(0).ToString(), String.Empty)}")
                    Else
                        sender.ErrorResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_READ_PROPERTY, invokeId, BacnetErrorClasses.ERROR_CLASS_DEVICE, BacnetErrorCodes.ERROR_CODE_OTHER)
                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} answered readpropertyrequest for object:{objectId} pi:{_Property.propertyIdentifier} index:{_Property.propertyArrayIndex} with error")
                    End If
                Catch ex As Exception
                    sender.ErrorResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_READ_PROPERTY, invokeId, BacnetErrorClasses.ERROR_CLASS_DEVICE, BacnetErrorCodes.ERROR_CODE_OTHER)
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} answered readpropertyrequest {_Property.propertyIdentifier} with error exception {ex.Message} ")
                End Try
            End SyncLock
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers, renews or cancels a server-side COV subscription under myBACnetServerlockObject.
    ''' It acknowledges the request and, for non-cancel requests, sends one immediate notification
    ''' with all current properties of the object.
    ''' </summary>
    Private Sub ServerSubscriveCOVHandler(sender As BacnetClient, adr As BacnetAddress, invoke_id As Byte, subscriberProcessIdentifier As UInteger, monitoredObjectIdentifier As BacnetObjectId, cancellationRequest As Boolean, issueConfirmedNotifications As Boolean, lifetime As UInteger, max_segments As BacnetMaxSegments)
        Try
            If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} received SubscriveCOV")
            SyncLock myBACnetServerlockObject
                Try
                    ' handle subscription
                    Dim [sub] As ServerSubscription = ServerHandleSubscriptionRequest(sender, adr, invoke_id, subscriberProcessIdentifier, monitoredObjectIdentifier, 8, cancellationRequest, issueConfirmedNotifications, lifetime, 0.0F)

                    ' send response
                    sender.SimpleAckResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_SUBSCRIBE_COV, invoke_id)

                    ' send immediate notification (BACnet Spec 13.1.4)
                    If Not cancellationRequest Then
                        ' Holds all properties read from the storage. They are sent only if
                        ' ReadPropertyAll succeeds.
                        Dim vals As IList(Of BacnetPropertyValue)
                        If myBACnetServerStorage.ReadPropertyAll([sub].monitoredObjectIdentifier, vals) Then
                            ' The notification goes to the subscriber's address with the remaining
                            ' lifetime as reported by the subscription.
                            If Not sender.Notify(adr, [sub].subscriberProcessIdentifier, myBACnetServerStorage.DeviceId, [sub].monitoredObjectIdentifier, CType([sub].GetTimeRemaining, UInteger), [sub].issueConfirmedNotifications, vals) Then
                                If HostSettings.DebugBACnet = True Then
                                    LogInfo($"{SystemName} [ServerSubscriveCOVHandler] could not send notify")
                                End If


                            Else
                                If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                                    LogInfoForHostStartUpAndPush($"{SystemName} Server subscription to vid:{sender.VendorId} {[sub].monitoredObjectIdentifier.ToString()}")
                                End If

                            End If

                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Finds an existing subscription by client, address, object and property id. A cancel request
    ''' with a match removes it, acknowledges the request and returns Nothing. Otherwise a new
    ''' subscription is added or the matching one is renewed, and the renewed or new entry is
    ''' returned.
    ''' </summary>
    Private Function ServerHandleSubscriptionRequest(sender As BacnetClient, adr As BacnetAddress, invoke_id As Byte, subscriberProcessIdentifier As UInteger, monitoredObjectIdentifier As BacnetObjectId, property_id As UInteger, cancellationRequest As Boolean, issueConfirmedNotifications As Boolean, lifetime As UInteger, covIncrement As Single) As ServerSubscription
        ' Clears expired entries first, so a match can only be a live subscription.
        ServerRemoveOldSubscriptions()

        ' find matching subscription
        Dim subToRemove As Object
        Dim [sub] As ServerSubscription
        subToRemove = Nothing
        [sub] = Nothing
        Dim l As List(Of ServerSubscription) = Nothing
        ' l stays Nothing when the object has no list yet. The add branch then creates and
        ' registers it.
        If myBACnetServerSubscriptions.ContainsKey(monitoredObjectIdentifier) Then
            ' only one subscriptions...
            l = myBACnetServerSubscriptions(monitoredObjectIdentifier)
            For Each s As ServerSubscription In l
                ' A second request from the same client and address for the same object matches
                ' here and is renewed instead of being added twice.
                If s.reciever.Equals(sender) AndAlso s.reciever_address.Equals(adr) AndAlso s.monitoredObjectIdentifier.Equals(monitoredObjectIdentifier) AndAlso s.monitoredProperty.propertyIdentifier = property_id Then
                    [sub] = s
                    subToRemove = s
                    Exit For
                End If
            Next
        End If

        ' Removing the last subscriber also removes the object's key, keeping the rule that stored
        ' lists are never empty.
        If cancellationRequest AndAlso subToRemove IsNot Nothing Then
            l.Remove(subToRemove)
            If l.Count = 0 Then myBACnetServerSubscriptions.Remove(subToRemove.monitoredObjectIdentifier)

            ' send response
            sender.SimpleAckResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_SUBSCRIBE_COV, invoke_id)

            ' no more processing on a cancelation request
            Return Nothing
        Else
            ' add subscription
            If [sub] Is Nothing Then
                ' New entries always monitor the same property reference, built from the id and
                ' UInt32.MaxValue. The match above compares against that id.
                [sub] = New ServerSubscription(sender, adr, subscriberProcessIdentifier, monitoredObjectIdentifier, New BacnetPropertyReference(8, UInt32.MaxValue), issueConfirmedNotifications, lifetime, covIncrement)

                If l Is Nothing Then
                    l = New List(Of ServerSubscription)
                    myBACnetServerSubscriptions.Add([sub].monitoredObjectIdentifier, l)
                End If

                l.Add([sub])
            End If
            ' Renewal updates the confirmation flag and lifetime and restarts the clock, so
            ' GetTimeRemaining counts from now.
            [sub].issueConfirmedNotifications = issueConfirmedNotifications
            [sub].lifetime = lifetime
            [sub].start = DateTime.Now

            Return [sub]
        End If
    End Function

    ''' <summary>
    ''' Drops every subscription whose GetTimeRemaining is -1, then deletes object keys whose lists
    ''' became empty.
    ''' </summary>
    Private Sub ServerRemoveOldSubscriptions()
        Dim lst As New LinkedList(Of BacnetObjectId)

        For Each kv As KeyValuePair(Of BacnetObjectId, List(Of ServerSubscription)) In myBACnetServerSubscriptions
            ' Walks backwards so RemoveAt does not shift entries that are still to be checked.
            For i As Integer = kv.Value.Count - 1 To 0 Step -1
                If kv.Value(i).GetTimeRemaining < 0 Then
                    kv.Value.RemoveAt(i)
                End If
            Next

            If kv.Value.Count = 0 Then
                lst.AddLast(kv.Key)
            End If
        Next

        ' Keys are collected first and removed after the loop, because removing from a dictionary
        ' while enumerating it throws.
        For Each id As BacnetObjectId In lst
            myBACnetServerSubscriptions.Remove(id)
        Next
    End Sub
    ''' <summary>
    ''' Only logs the request.
    ''' </summary>
    Private Sub ServerSubscribeCOVPropertyHandler()
        Try
            If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} received SubscriveCOVProperty")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Accepts writes only to the present value of binary value, input or output objects;
    ''' everything else is denied. Accepted values go into the storage and are then written to the
    ''' database for the mapped data point.
    ''' </summary>
    Private Sub ServerWritePropertyRequestHandler(sender As BacnetClient, adr As BacnetAddress, invoke_id As Byte, object_id As BacnetObjectId, value As BacnetPropertyValue, max_segments As BacnetMaxSegments)
        Dim myCache As clsCache = HostCacheInstance
        ' For example, a write to an analog value, or to a binary object's description, gets
        ' write-access-denied.
        If (object_id.Type <> BacnetObjectTypes.OBJECT_BINARY_VALUE AndAlso object_id.Type <> BacnetObjectTypes.OBJECT_BINARY_INPUT AndAlso object_id.Type <> BacnetObjectTypes.OBJECT_BINARY_OUTPUT) OrElse value.property.propertyIdentifier <> BacnetPropertyIds.PROP_PRESENT_VALUE Then

            sender.ErrorResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY, invoke_id, BacnetErrorClasses.ERROR_CLASS_OBJECT, BacnetErrorCodes.ERROR_CODE_WRITE_ACCESS_DENIED)
            If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} unconfirmed WriteRequest for object:{object_id} value:{value}")
            Return
        End If


        SyncLock myBACnetServerStorage
            Try
                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write01 object_instance:{object_id.Instance} object_Type:{object_id.Type} pi:{value.property.propertyIdentifier} value:{value.value(0)}")
                ' The first value is written as a commandable value at the given priority. Objects
                ' the storage does not treat as commandable report NotForMe and are written
                ' plainly on the next step.
                Dim status As DeviceStorage.ErrorCodes = myBACnetServerStorage.WriteCommandableProperty(object_id, CType(value.property.propertyIdentifier, BacnetPropertyIds), value.value(0), CUInt(value.priority))

                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write02 code:{status.ToString}")

                If status = DeviceStorage.ErrorCodes.NotForMe Then
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write02a not for me")
                    status = myBACnetServerStorage.WriteProperty(object_id, CType(value.property.propertyIdentifier, BacnetPropertyIds), value.property.propertyArrayIndex, value.value, False)
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write02b code:{status.ToString}")
                End If

                If status = DeviceStorage.ErrorCodes.Good Then
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write03 errocodes.good")
                    ' The configuration entry is found by instance alone. This works because
                    ' SetBACnetServerDatenpunkte numbers instances uniquely across all types.
                    Dim myBACnetServerProperty As clsBACnetServerProperty = myCache.ConfigBACnetServerProperty_Collect.FirstOrDefault(Function(x) x.instance = object_id.Instance)
                    If myBACnetServerProperty IsNot Nothing Then
                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write04 DK:{myBACnetServerProperty.myDK.sName} value:{value.value(0).Value}")

                        ' REAL, DOUBLE and ENUMERATED values are stored according to the data
                        ' point's type. BOOLEAN values are handled in the branch below.
                        If (value.value(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL OrElse value.value(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE) OrElse value.value(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED Then


                            Select Case myBACnetServerProperty.myDK.valuetyp
                                Case clsDataKonfig.DataKonfigTyp._Numeric
                                    ' The database call takes an integer slot, a boolean slot, a
                                    ' numeric slot and a text slot in that order, the same order
                                    ' OnCOVNotification uses.
                                    myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetServerProperty.myDK, CInt(myBACnetServerProperty.myDK.valuetyp), Date.Now(), 0, 0, CType(value.value(0).Value, Double), "", False, False, Nothing, Date.MinValue)

                                Case clsDataKonfig.DataKonfigTyp._Integer
                                    myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetServerProperty.myDK, CInt(myBACnetServerProperty.myDK.valuetyp), Date.Now(), CType(value.value(0).Value, Short), 0, 0, "", False, False, Nothing, Date.MinValue)
                                Case clsDataKonfig.DataKonfigTyp._Bool
                                    ' For boolean points, any non-zero value is stored as 1 in the
                                    ' boolean slot.
                                    If CType(value.value(0).Value, Integer) = 0 Then
                                        myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetServerProperty.myDK, CInt(myBACnetServerProperty.myDK.valuetyp), Date.Now(), 0, 0, 0, "", False, False, Nothing, Date.MinValue)
                                    Else
                                        myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetServerProperty.myDK, CInt(myBACnetServerProperty.myDK.valuetyp), Date.Now(), 0, 1, 0, "", False, False, Nothing, Date.MinValue)
                                    End If
                            End Select
                        ElseIf value.value(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN Then
                            ' A BOOLEAN True converts to -1 in VB, which is non-zero and so
                            ' becomes 1. The same 0 or 1 goes into the integer, boolean and
                            ' numeric slots.
                            Dim setval As Integer
                            If CType(value.value(0).Value, Integer) <> 0 Then
                                setval = 1
                            End If
                            myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetServerProperty.myDK, CInt(myBACnetServerProperty.myDK.valuetyp), Date.Now(), setval, setval, setval, "", False, False, Nothing, Date.MinValue)
                        Else
                            If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write0a tag unknown {value.value(0).Tag}")
                        End If


                        ' Acknowledged once a configuration entry was found, whichever tag branch
                        ' ran.
                        sender.SimpleAckResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY, invoke_id)
                    Else
                        ' Storage accepted the write but no configured property has this instance.
                        sender.ErrorResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY, invoke_id, BacnetErrorClasses.ERROR_CLASS_OBJECT, BacnetErrorCodes.ERROR_CODE_UNKNOWN_OBJECT)
                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} write error no object_id instance {object_id.Instance} found")
                    End If
                Else
                    sender.ErrorResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY, invoke_id, BacnetErrorClasses.ERROR_CLASS_OBJECT, BacnetErrorCodes.ERROR_CODE_WRITE_ACCESS_DENIED)
                End If
            Catch ex As Exception
                sender.ErrorResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY, invoke_id, BacnetErrorClasses.ERROR_CLASS_OBJECT, BacnetErrorCodes.ERROR_CODE_WRITE_ACCESS_DENIED)
                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} exception {ex.Message}")
            End Try
        End SyncLock

    End Sub


    ''' <summary>
    ''' Attached to Who-Is on the client lines and does nothing with the request. It returns
    ''' Nothing, which the event does not use.
    ''' </summary>
    Private Function OnWhoIsIgnore(ByVal sender As BacnetClient, ByVal adr As BacnetAddress, ByVal low_limit As Integer, ByVal high_limit As Integer) As BacnetClient.WhoIsHandler
        Try
            Return Nothing
        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Handles I-Am on the client lines. The module's own server is skipped, each new device is
    ''' recorded on its line, and its objects are scanned with getObjectList on this callback's
    ''' thread. Nothing is returned on every path.
    ''' </summary>
    Private Function OnIam(ByVal sender As BacnetClient, ByVal adr As BacnetAddress, ByVal device_id As UInteger, ByVal max_apdu As UInteger, ByVal segmentation As BacnetSegmentations, ByVal vendor_id As UInt16) As BacnetClient.IamHandler
        ' The module's own server is recognised by matching both its device id and the vendor id
        ' set in SetBACnetServerPortAndHandler.
        Try
            'skip BACnet Loopback 
            If myBACnetServerStorage IsNot Nothing AndAlso device_id = myBACnetServerStorage.DeviceId AndAlso vendor_id = myDefaultVendorID Then
                If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                    LogInfo($"{SystemName} skipped SiMon loopback OnIam")
                End If

                Return Nothing
            End If

            If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then
                LogInfo($"{SystemName} OnIam: {adr}/{device_id}")
            End If


            ' add devices to list
            Dim key As KeyValuePair(Of BacnetAddress, UInteger) = New KeyValuePair(Of BacnetAddress, UInteger)(adr, device_id)
            ' Senders that are not client lines, such as the server client, are ignored.
            If Not BACnetClientTransports.ContainsKey(sender) Then
                Return Nothing
            End If

            ' Only the first I-Am from a given address and device id leads to a scan; repeats
            ' return at once.
            If Not BACnetClientTransports(sender).Devices.Contains(key) Then

                ' add key
                BACnetClientTransports(sender).Devices.Add(key)
                LogInfo($"{SystemName} OnIam: new BACnet device " + adr.ToString() + "/" + CStr(device_id))

                ' read objects
                getObjectList(sender, adr, device_id)

            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Event notifications are received and discarded.
    ''' </summary>
    Private Function OnEventNotify(ByVal sender As BacnetClient, ByVal adr As BacnetAddress, ByVal invoke_id As Byte, EventData As BacnetEventNotificationData, need_confirm As Boolean) As BacnetClient.EventNotificationCallbackHandler
        Return Nothing

    End Function


    ''' <summary>
    ''' Maps COV notifications, real or synthesised by the polling loop, onto configuration entries
    ''' whose subKey equals the key rebuilt here. Present values are written to the database when
    ''' they differ from the data point's last value. Status flags are only logged, and confirmed
    ''' notifications are acknowledged.
    ''' </summary>
    Private Function OnCOVNotification(ByVal sender As BacnetClient, ByVal adr As BacnetAddress, ByVal invoke_id As Byte, ByVal subscriberProcessIdentifier As UInteger, ByVal initiatingDeviceIdentifier As BacnetObjectId, ByVal monitoredObjectIdentifier As BacnetObjectId, ByVal timeRemaining As UInteger, ByVal need_confirm As Boolean, ByVal values As ICollection(Of BacnetPropertyValue), ByVal max_segments As BacnetMaxSegments) As BacnetClient.COVNotificationHandler
        Try
            Dim myCache = HostCacheInstance
            ' Rebuilt as address, device instance and process id. This equals the key
            ' CreateSubscription produced, because the subscribe id was sent as the process id,
            ' for example "<adr>:1234:5".
            Dim subscription_key As String = adr.ToString() + ":" + initiatingDeviceIdentifier.Instance.ToString() + ":" + subscriberProcessIdentifier.ToString()

            For Each prop As BacnetPropertyValue In values
                Select Case prop.property.propertyIdentifier
                    Case BacnetPropertyIds.PROP_PRESENT_VALUE
                        Try
                            ' Several configuration entries may share a key, and each one is
                            ' written.
                            For Each myBACnetClientProperty As clsBACnetProperty In From x In myCache.ConfigBACnetProperty_Collect Where x.subKey = subscription_key
                                Select Case myBACnetClientProperty.myDK.valuetyp
                                    Case clsDataKonfig.DataKonfigTyp._Bool
                                        Dim val As Integer
                                        ' The text of the value must parse as an integer. Non-zero
                                        ' becomes 1, for example "3" gives 1; text that does not
                                        ' parse is skipped.
                                        If Integer.TryParse(ConvertToText(prop.value), val) = True Then
                                            If val <> 0 Then
                                                val = 1
                                            End If
                                            ' Writes only on a change, so repeated equal
                                            ' notifications or polls add no database rows.
                                            If myBACnetClientProperty.myDK.lastvaluebool(True, 1) <> val Then
                                                myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetClientProperty.myDK, CInt(myBACnetClientProperty.myDK.valuetyp), Date.Now(), 0, val, 0, "", False, False, Nothing, Date.MinValue)
                                            End If
                                        End If
                                    Case clsDataKonfig.DataKonfigTyp._Integer
                                        Dim val As Integer
                                        If Integer.TryParse(ConvertToText(prop.value), val) = True Then
                                            If myBACnetClientProperty.myDK.lastvalueint(True, 1) <> val Then
                                                myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetClientProperty.myDK, CInt(myBACnetClientProperty.myDK.valuetyp), Date.Now(), val, 0, 0, "", False, False, Nothing, Date.MinValue)
                                            End If
                                        End If

                                    Case clsDataKonfig.DataKonfigTyp._Numeric
                                        Dim val As Double
                                        ' Parsed with Double.TryParse in the current culture; the
                                        ' write happens only when the value differs from the last
                                        ' numeric value.
                                        If Double.TryParse(ConvertToText(prop.value), val) = True Then
                                            If myBACnetClientProperty.myDK.lastvaluenumeric(True, 1) <> val Then
                                                myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetClientProperty.myDK, CInt(myBACnetClientProperty.myDK.valuetyp), Date.Now(), 0, 0, val, "", False, False, Nothing, Date.MinValue)
                                            End If
                                        End If
                                    Case clsDataKonfig.DataKonfigTyp._String
                                        ' String points are written on every notification, without
                                        ' comparing to the last value.
                                        myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myBACnetClientProperty.myDK, CInt(myBACnetClientProperty.myDK.valuetyp), Date.Now(), 0, 0, 0, ConvertToText(prop.value), False, False, Nothing, Date.MinValue)

                                    Case Else
                                End Select
                            Next

                        Catch ex As Exception
                            LogError(ex)
                        End Try
                    Case BacnetPropertyIds.PROP_STATUS_FLAGS
                        ' Only the first set flag is named, in the order fault, alarm, out of
                        ' service, overridden. A value with both fault and alarm logs "FAULT,".
                        If prop.value IsNot Nothing AndAlso prop.value.Count > 0 Then
                            Dim obj As Object = prop.value(0).Value
                            Dim bs As BacnetBitString = CType(obj, BacnetBitString)
                            Dim val As Integer = CType(bs.ConvertToInt(), Integer)
                            Dim value As String = ""

                            If (val And BacnetStatusFlags.STATUS_FLAG_FAULT) = BacnetStatusFlags.STATUS_FLAG_FAULT Then
                                value += "FAULT,"
                            ElseIf (val And BacnetStatusFlags.STATUS_FLAG_IN_ALARM) = BacnetStatusFlags.STATUS_FLAG_IN_ALARM Then
                                value += "ALARM,"
                            ElseIf (val And BacnetStatusFlags.STATUS_FLAG_OUT_OF_SERVICE) = BacnetStatusFlags.STATUS_FLAG_OUT_OF_SERVICE Then
                                value += "OOS,"
                            ElseIf (val And BacnetStatusFlags.STATUS_FLAG_OVERRIDDEN) = BacnetStatusFlags.STATUS_FLAG_OVERRIDDEN Then
                                value += "OR,"
                            End If

                            If value <> "" Then
                                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} sub_key {DateTime.Now.ToString()} Status: {value}")
                            Else
                                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} sub_key {DateTime.Now.ToString()} Status:OK")
                            End If
                        End If
                    Case Else
                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} sub_key {DateTime.Now.ToString()} not implemented property: {prop.property.propertyIdentifier}")

                End Select
            Next


            ' The polling loop passes False here, so only device notifications that ask for
            ' confirmation are acknowledged.
            If need_confirm Then
                sender.SimpleAckResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_COV_NOTIFICATION, invoke_id)
            End If
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans a newly seen device. If the whole object list can be read, every non-device object is
    ''' matched by name, IP and device name against the client configuration and either subscribed
    ''' (read) or linked for write-through (write). Otherwise only the list length is read and
    ''' AddObjectListOneByOneAsync reads the entries by index.
    ''' </summary>
    Private Sub getObjectList(ByVal comm As BacnetClient, ByVal adr As BacnetAddress, ByVal device_id As UInteger)
        Dim myCache As clsCache = HostCacheInstance
        Dim old_timeout As Integer = comm.Timeout
        Try
            ' prepare
            Dim _value As IList(Of BacnetValue) = Nothing

            ' read full list in one go
            Try
                ' First tries the whole list in one request. A failed request or an exception
                ' leaves _value Nothing and switches to the index-by-index path.
                If (Not comm.ReadPropertyRequest(adr, New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, device_id), BacnetPropertyIds.PROP_OBJECT_LIST, _value)) Then
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: didn't get response from 'Object List'")
                    _value = Nothing
                End If


            Catch ex As Exception
                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: got exception from 'Object List'")
                _value = Nothing
            End Try

            ' not supported, read one-by-one
            If _value Is Nothing Then
                'If not supported...
                Dim cnt As UInteger
                Try
                    ' Index 0 of the list is its length. The one-by-one path starts from this
                    ' count.
                    If (Not comm.ReadPropertyRequest(adr, New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, device_id), BacnetPropertyIds.PROP_OBJECT_LIST, _value, 0, CType(0, UInteger))) Then
                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: Couldn't fetch objects")
                        Return
                    End If
                Catch ex As Exception
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: Error during read: " + ex.Message)
                    Return
                End Try

                ' The count must come back as a single UInteger. Anything else ends the scan.
                If _value IsNot Nothing AndAlso _value.Count = 1 AndAlso TypeOf (_value(0).Value) Is UInteger Then
                    cnt = CType(_value(0).Value, UInteger)
                Else
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: Couldn't read 'Object List' count")
                    Return
                End If


                ' Reads the entries by index and logs them; no subscriptions are created on this
                ' path.
                AddObjectListOneByOneAsync(comm, adr, device_id, cnt, AsyncRequestId)
            Else
                ' read all succeded, remember objects
                Dim address_space As List(Of BacnetObjectId) = SortBacnetObjects(_value)
                ' address_space holds the sorted ids, including the device object itself.
                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: address Space : " + address_space.Count.ToString() + " objects")
                ' handle subscribes...

                Dim deviceobjid As BacnetObjectId = address_space.FirstOrDefault(Function(x) x.Type = BacnetObjectTypes.OBJECT_DEVICE)

                ' Stays empty when the device name cannot be read, and then no object of this
                ' device is matched.
                Dim objectName As String = ""
                Try
                    Try
                        Dim _vals As IList(Of BacnetValue) = Nothing

                        ' objectname
                        If comm.ReadPropertyRequest(adr, deviceobjid, BacnetPropertyIds.PROP_OBJECT_NAME, _vals, 0, UInteger.MaxValue) Then objectName = _vals(0).ToString()
                    Catch
                    End Try
                Catch ex As Exception
                End Try


                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: matched to device '{objectName}'")

                ' Matching needs the device name, because configuration entries may select devices
                ' by name.
                If objectName <> "" Then

                    For Each objbacnetid In address_space

                        ' The device object is not a data point, so it is skipped.
                        If objbacnetid.Type = BacnetObjectTypes.OBJECT_DEVICE Then
                            Continue For

                        End If
                        Dim _name As String = ""
                        Try
                            ' GetObjectName returns marker texts on timeout or error instead of
                            ' throwing. Those texts only match a configuration entry whose
                            ' instance holds the same text.
                            _name = GetObjectName(comm, adr, objbacnetid)
                        Catch ex As Exception
                        End Try

                        ' create subscription
                        Dim ipadress = CStr(adr.adr(0)) & "." & CStr(adr.adr(1)) & "." & CStr(adr.adr(2)) & "." & CStr(adr.adr(3))

                        ' The configuration's instance field holds the object name, so entries are
                        ' selected by name before address and device checks.
                        For Each relevantProp As clsBACnetProperty In myCache.ConfigBACnetProperty_Collect.Where(Function(x) x.instance = _name)
                            ' An empty or "*" device matches by IP only, an empty or "*" IP
                            ' matches by device name only, and otherwise both must match. For
                            ' example, device "*" with IP a.b.c.d accepts the object only from the
                            ' device at a.b.c.d.
                            If String.IsNullOrEmpty(relevantProp.device) OrElse relevantProp.device = "*" Then
                                If relevantProp.ip <> ipadress Then
                                    Continue For
                                End If
                            ElseIf String.IsNullOrEmpty(relevantProp.ip) OrElse relevantProp.ip = "*" Then
                                If relevantProp.device <> objectName Then
                                    Continue For
                                End If
                            Else
                                ' The IP text above is built from the first four address bytes, so
                                ' bytes a, b, c, d give "a.b.c.d".
                                If relevantProp.ip <> ipadress OrElse relevantProp.device <> objectName Then
                                    Continue For
                                End If
                            End If

                            ' rw 0 marks a read point that gets a COV subscription or polling. Any
                            ' other value creates a write-through entry instead.
                            If relevantProp.rw = 0 Then
                                ' Substring(7) drops the first seven characters of the id text, so
                                ' a text like OBJECT_ANALOG_INPUT:3 is logged as ANALOG_INPUT:3.
                                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: found and accepted: " + _name + " - " + objbacnetid.ToString().Substring(7) + " - " + objbacnetid.Instance.ToString())

                                ' subKey is passed ByRef, so VB writes the generated key back into
                                ' the configuration property when the call returns.
                                ' OnCOVNotification and the polling loop use that key to find this
                                ' entry.
                                Dim subscribed As Boolean = CreateSubscription(comm, adr, device_id, objbacnetid, relevantProp.subKey, relevantProp.interval)
                                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: subscription successful: " + subscribed.ToString() + "[" + relevantProp.subKey + "]")


                            Else
                                ' Write entries are kept only when a data point is attached;
                                ' without one the entry is dropped.
                                Dim newWriteProp As New clsBACnetClientWriteElement
                                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} getObjectList: new write entry: {_name} ")
                                If relevantProp.myDK IsNot Nothing Then
                                    newWriteProp.myDK = relevantProp.myDK
                                    newWriteProp.myDevice = adr
                                    newWriteProp.myBACnetClient = comm
                                    newWriteProp.myBacnetObjectId = objbacnetid
                                    ' After this, every change of the local data point calls
                                    ' WriteScalar and writes to the remote object.
                                    AddHandler relevantProp.myDK.ValueChanged, AddressOf newWriteProp.WriteScalar
                                    BACnetClientWriteEntries.Add(newWriteProp)
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reads list entries 1 to count one request at a time and logs each value. The first failed
    ''' read, or a change of AsyncRequestId since the call started, ends the loop.
    ''' </summary>
    Private Sub AddObjectListOneByOneAsync(ByVal comm As BacnetClient, ByVal adr As BacnetAddress, ByVal device_id As UInteger, ByVal count As UInteger, ByVal _AsyncRequstID As Integer)
        Try
            ' fetch 'object list' one-by-one
            For index As Integer = 1 To CInt(count)
                Dim _value As IList(Of BacnetValue) = Nothing
                ' Indexes start at 1 because index 0 holds the length, already read by
                ' getObjectList.
                If (Not comm.ReadPropertyRequest(adr, New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, device_id), BacnetPropertyIds.PROP_OBJECT_LIST, _value, 0, CType(index, UInteger))) Then
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} AddObjectListOneByOne: Couldn't fetch object list index")
                    Return
                End If
                ' The id captured at call time is compared on every step, so changing the field
                ' stops an ongoing read.
                If _AsyncRequstID <> AsyncRequestId Then
                    Return
                End If

                For Each bvv In _value
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} AddObjectListOneByOne:" + adr.type.ToString() + " " + bvv.Value.ToString())
                Next
            Next
        Catch ex As Exception
            LogInfo($"{SystemName} AddObjectListOneByOne: Error during read: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts list entries that are either object ids or device-object-property references, taking
    ''' the object id from the latter. Any other value type makes the cast throw. The result is
    ''' sorted.
    ''' </summary>
    Private Function SortBacnetObjects(ByVal RawList As IList(Of BacnetValue)) As List(Of BacnetObjectId)
        Dim retVal As New List(Of BacnetObjectId)

        For Each _v In RawList
            If TypeOf (_v.Value) Is BacnetObjectId Then
                retVal.Add(CType(_v.Value, BacnetObjectId))
            Else
                Dim pr As BacnetDeviceObjectPropertyReference = CType(_v.Value, BacnetDeviceObjectPropertyReference)
                retVal.Add(pr.objectIdentifier)
            End If
        Next
        ' Sorted with the default comparer of BacnetObjectId.
        retVal.Sort()
        Return retVal
    End Function
    ''' <summary>
    ''' Turns values into text for parsing and storage: Nothing gives "[null]", an empty list gives
    ''' "", one value gives its text, and several give "{a,b,c}".
    ''' </summary>
    Private Function ConvertToText(ByVal values As IList(Of BacnetValue)) As String
        If values Is Nothing Then Return "[null]"
        If values.Count = 0 Then Return ""
        If values.Count = 1 Then Return values(0).Value.ToString()

        Dim sb As String = "{"
        For Each v In values
            sb += v.Value.ToString() + ","
        Next
        ' Removes the trailing comma added by the loop, so "{1,2," becomes "{1,2" before the
        ' closing brace.
        sb = sb.Substring(0, sb.Length - 1)
        sb += "}"

        Return sb
    End Function
    ''' <summary>
    ''' Registers a subscription under a new key and writes that key back through sub_key. It then
    ''' either subscribes to COV (interval 0) or starts a polling thread; True means an active COV
    ''' subscription. Any exception returns False.
    ''' </summary>
    Private Function CreateSubscription(ByVal comm As BacnetClient, ByVal adr As BacnetAddress, ByVal device_id As UInteger, ByVal object_id As BacnetObjectId, ByRef sub_key As String, ByVal _period As Integer) As Boolean
        Try
            ' Device ids above 4194302 are replaced by the id the device reports through
            ' FetchDeviceId.
            If device_id > 4194302 Then device_id = FetchDeviceId(comm, adr)
            ' Each call takes the next number, which becomes both the subscribe id and the last
            ' part of the key.
            m_next_subscription_id += 1
            ' For example, device 1234 and counter 5 give "<adr>:1234:5". OnCOVNotification
            ' rebuilds this same key from notifications.
            sub_key = adr.ToString() + ":" + device_id.ToString() + ":" + m_next_subscription_id.ToString()
            ' add subscription

            Dim newSubscription As Subscription = New Subscription(comm, adr, New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, device_id), object_id, sub_key, CUInt(m_next_subscription_id))

            ' read COVInc
            Dim _value As IList(Of BacnetValue) = Nothing
            If (comm.ReadPropertyRequest(adr, object_id, BacnetPropertyIds.PROP_COV_INCREMENT, _value, 0, UInteger.MaxValue)) Then
            End If
            ' check/update subscription-status
            SyncLock BACnetClient_subscription_list
                ' Added before subscribing, so the refresh timer, the unload cancel and the
                ' polling loop can find the entry. Add throws on a duplicate key, and the outer
                ' Catch then returns False.
                BACnetClient_subscription_list.Add(sub_key, newSubscription)
            End SyncLock

            ' subscribe
            Dim valid_subscription As Boolean = False
            Try
                ' COV is attempted only for interval 0. A configured interval means polling
                ' without trying COV.
                If _period = 0 Then valid_subscription = comm.SubscribeCOVRequest(adr, object_id, CUInt(m_next_subscription_id), False, False, lifetimeBACNetSubscription, 0)
            Catch
            End Try
            ' polling might actually be better on devices with bad 
            ' internal cov-cache (most slave/gateways).
            ' if we can't subscribe, start polling... as long as we the device listed in the transports map.
            If Not valid_subscription Then
                ' A refused COV subscription falls back to polling every defaultPollingInterval
                ' seconds. An explicit interval keeps its own period.
                If _period = 0 Then
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} subscription failed")
                    _period = defaultPollingInterval
                Else
                End If

                ' Inactive entries are skipped by the refresh timer and by the unload cancel.
                newSubscription.is_active_subscription = False

                ' start real polling
                Threading.ThreadPool.QueueUserWorkItem(Function() ReadPropertyPollingReplacementToCOV(newSubscription, _period))
                ' False signals polling; the thread keeps running until a read fails or the key
                ' leaves the list.
                Return False
            End If
            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one property of a remote object and adds it to values; False when the read fails.
    ''' </summary>
    Private Function ReadProperty(ByVal comm As BacnetClient, ByVal adr As BacnetAddress, ByVal object_id As BacnetObjectId, ByVal property_id As BacnetPropertyIds, ByRef values As IList(Of BacnetPropertyValue), ByVal array_index As UInteger) As Boolean
        ' Wraps one ReadPropertyRequest into a BacnetPropertyValue appended to values, so polling
        ' can pass the same structure OnCOVNotification receives.
        Dim _value As IList(Of BacnetValue) = Nothing
        If Not comm.ReadPropertyRequest(adr, object_id, property_id, _value, 0, array_index) Then Return False
        Dim pv As New BacnetPropertyValue
        ' The property reference records the requested property and array index.
        pv.property = New BacnetPropertyReference(CUInt(property_id), array_index)
        pv.value = _value
        values.Add(pv)
        Return True
    End Function

        ''' <summary>
        ''' Polling loop that stands in for COV. It reads the present value, hands it to
        ''' OnCOVNotification as if notified, and sleeps the period. It returns 0 on the first
        ''' failed read, when the key is no longer in the subscription list, or on any exception.
        ''' </summary>
        Private Function ReadPropertyPollingReplacementToCOV(ByVal _subscription As Subscription, ByVal period As Integer) As Object
        Try

            ' while we're still subscribed...
            While True
                ' A fresh list each round, so only the latest value is passed on.
                Dim _values As IList(Of BacnetPropertyValue) = New List(Of BacnetPropertyValue)
                ' UInteger.MaxValue as the array index requests the whole value. A single failed
                ' read ends polling for good.
                If (Not ReadProperty(_subscription.comm, _subscription.adr, _subscription.object_id, BacnetPropertyIds.PROP_PRESENT_VALUE, _values, UInteger.MaxValue)) Then
                    Return 0

                End If
                ' The key check and the notification run under the list lock, so a cleared list is
                ' seen before another value is processed.
                SyncLock BACnetClient_subscription_list
                    If BACnetClient_subscription_list.ContainsKey(_subscription.sub_key) Then
                        ' Passes the subscribe id and device object id so OnCOVNotification
                        ' rebuilds the same key as CreateSubscription. need_confirm False means no
                        ' acknowledgement is sent.
                        OnCOVNotification(_subscription.comm, _subscription.adr, Nothing, _subscription.subscribe_id, _subscription.device_id, _subscription.object_id, 0, False, _values, Nothing)
                    Else
                        'this is to exit the function after the subscription_list is empty after a movement switch.
                        Return 0
                    End If
                End SyncLock

                ' Math.Max keeps a period of 0 from becoming a busy loop, so 0 sleeps 1000 ms and
                ' 10 sleeps 10000 ms.
                Threading.Thread.Sleep(Math.Max(1, period) * 1000)
            End While
        Catch
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Reads the object identifier from the device object with instance &amp;H3FFFFF and returns
    ''' the instance it reports. A failed read, or a reply that is not an object id, returns
    ''' 16777215.
    ''' </summary>
    Private Function FetchDeviceId(ByVal comm As BacnetClient, ByVal adr As BacnetAddress) As UInteger
        Dim _val As IList(Of BacnetValue) = Nothing
        If comm.ReadPropertyRequest(adr, New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, &H3FFFFF), BacnetPropertyIds.PROP_OBJECT_IDENTIFIER, _val, 0, UInteger.MaxValue) Then
            If _val IsNot Nothing AndAlso _val.Count > 0 AndAlso TypeOf (_val(0).Value) Is BacnetObjectId Then
                Dim id As BacnetObjectId = CType(_val(0).Value, BacnetObjectId)
                Return id.Instance
            Else
                Return 16777215
            End If
        Else
            'defaultinstance
            Return 16777215
        End If
    End Function

    ''' <summary>
    ''' Reads an object's name as text. An empty reply gives "", no answer gives "[Timed out]", and
    ''' an exception gives "[Error: message ]". Callers compare these texts against configured
    ''' names.
    ''' </summary>
    Private Function GetObjectName(ByVal comm As BacnetClient, ByVal adr As BacnetAddress, ByVal object_id As BacnetObjectId) As String
        Try
            Dim value As IList(Of BacnetValue) = Nothing
            If comm.ReadPropertyRequest(adr, object_id, BacnetPropertyIds.PROP_OBJECT_NAME, value, 0, UInteger.MaxValue) Then
                If value Is Nothing OrElse value.Count = 0 Then Return ""
                Return (value.Item(0).Value.ToString())
            Else
                Return "[Timed out]"
            End If
        Catch ex As Exception
            Return "[Error: " + ex.Message + " ]"
        End Try
    End Function

    ''' <summary>
    ''' Renews each active COV subscription with the same id and lifetime, so devices keep sending
    ''' notifications. Polling entries are skipped.
    ''' </summary>
    Private Sub myBACnetTimerrefreshSubscriptions_tick(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Dim mySubscriptions As List(Of KeyValuePair(Of String, Subscription))
            SyncLock BACnetClient_subscription_list
                ' Works on a copy taken under the lock, so subscriptions can be added while the
                ' slow network calls run.
                mySubscriptions = BACnetClient_subscription_list.ToList()
            End SyncLock
            For Each mySubscription In mySubscriptions
                Try
                    If mySubscription.Value.is_active_subscription = True Then


                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} refresh subscription " & mySubscription.Value.sub_key)
                        ' False as the fourth argument renews, whereas the unload call passes True
                        ' to cancel.
                        Dim refreshResult = mySubscription.Value.comm.SubscribeCOVRequest(mySubscription.Value.adr, mySubscription.Value.object_id, mySubscription.Value.subscribe_id, False, False, lifetimeBACNetSubscription, 0)

                        If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} {refreshResult}")

                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Per client line, either renews foreign-device registration and sends Who-Is to the BBMD on
    ''' port 47808, or broadcasts Who-Is. Replies arrive in OnIam, which scans only devices not seen
    ''' before.
    ''' </summary>
    Private Sub myBACnetTimerWhoIs_tick(ByVal sender As Object, ByVal e As EventArgs)
        Try

            For Each BACnetClientTransport In BACnetClientTransports

                Dim comm As BacnetClient = BACnetClientTransport.Key
                Dim con As clsBacnetDeviceLine = BACnetClientTransport.Value
                If Not String.IsNullOrEmpty(con.BBMD) Then
                    ' Re-registering on every tick renews the registration before the lifetime
                    ' given here runs out, since the tick period is 300 s and the lifetime 600 s.
                    comm.RegisterAsForeignDevice(con.BBMD, lifetimeBACNetSubscription)
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} register foreign device sent")


                    comm.RemoteWhoIs(con.BBMD, 47808)
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} remote whois sent")


                Else
                    comm.WhoIs()
                    If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} whois sent")
                End If

            Next
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Broadcasts the server's I-Am and then sends one directly to each configured BBMD entry.
    ''' Nothing is sent while the server is not running.
    ''' </summary>
    Private Sub myBACnetTimerServerIam_tick(ByVal sender As Object, ByVal e As EventArgs)
        Try

            If myBACnetServer IsNot Nothing Then
                myBACnetServer.Iam(myBACnetServerStorage.DeviceId, BacnetSegmentations.SEGMENTATION_BOTH)
                If HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} server send Iam")
                For Each bbmdIpPort In myBACnetServerBBMD

                    Dim myBBMdPartner = bbmdIpPort.Split(";")
                    ' Uses the first and third parts of the entry, so "A;B;P" sends to A:P.
                    Dim bacbbmd As New BacnetAddress(BacnetAddressTypes.IP, myBBMdPartner(0) + ":" + myBBMdPartner(2))

                    myBACnetServer.Iam(myBACnetServerStorage.DeviceId, BacnetSegmentations.SEGMENTATION_BOTH, bacbbmd)

                    If HostSettings.DebuggerVersion OrElse HostSettings.DebugBACnet = True Then LogInfo($"{SystemName} server send Iam to {bacbbmd}")
                Next
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the full object list of the server storage, one OBJECT_ID value per stored object in
    ''' storage order. Any exception returns Nothing.
    ''' </summary>
    Private Function GetServerObjectListAll() As BacnetValue()
        Try
            ' Sized to the current object count. BacnetValue elements start empty and are filled
            ' by index.
            Dim objectIds(myBACnetServerStorage.Objects.Length - 1) As BacnetValue
            For i = 0 To objectIds.Length - 1
                objectIds(i).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID
                objectIds(i).Value = New BacnetObjectId(myBACnetServerStorage.Objects(i).Type, myBACnetServerStorage.Objects(i).Instance)
            Next
            Return objectIds
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bit string of the object types the device object reports as supported, used both when
    ''' initialising and on each read through ServerReadOverride.
    ''' </summary>
    Private Function GetServerObjectTypesSupported() As BacnetBitString
        Try

            Dim bits As New BacnetBitString()
            bits.SetBit(56, False)
            bits.SetBit(BacnetObjectTypes.OBJECT_ANALOG_INPUT, True)
            bits.SetBit(BacnetObjectTypes.OBJECT_ANALOG_VALUE, True)
            bits.SetBit(BacnetObjectTypes.OBJECT_DEVICE, True)
            bits.SetBit(BacnetObjectTypes.OBJECT_BINARY_INPUT, True)
            bits.SetBit(BacnetObjectTypes.OBJECT_BINARY_VALUE, True)
            bits.SetBit(BacnetObjectTypes.OBJECT_INTEGER_VALUE, True)

            Return bits
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bit string of the services the device object reports as supported, written once into the
    ''' device object at initialisation.
    ''' </summary>
    Private Function GetServerProtocolServicesSupported() As BacnetBitString
        Try

            Dim bits As New BacnetBitString()
            bits.SetBit(41, False)

            bits.SetBit(BacnetServicesSupported.SERVICE_SUPPORTED_I_AM, True)
            bits.SetBit(BacnetServicesSupported.SERVICE_SUPPORTED_READ_PROPERTY, True)
            bits.SetBit(BacnetServicesSupported.SERVICE_SUPPORTED_WHO_HAS, True)
            bits.SetBit(BacnetServicesSupported.SERVICE_SUPPORTED_WHO_IS, True)
            bits.SetBit(BacnetServicesSupported.SERVICE_SUPPORTED_WRITE_PROPERTY, True)
            bits.SetBit(BacnetServicesSupported.SERVICE_SUPPORTED_SUBSCRIBE_COV, True)

            bits.SetBit(BacnetServicesSupported.SERVICE_SUPPORTED_REINITIALIZE_DEVICE, False)

            Return bits
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Status flags with fault, alarm, out of service and overridden all cleared, written for the
    ''' device object and for every data-point object.
    ''' </summary>
    Private Function GetStatusFlagsOK() As BacnetBitString
        Try

            Dim bits As New BacnetBitString()
            bits.SetBit(BacnetStatusFlags.STATUS_FLAG_FAULT, False)
            bits.SetBit(BacnetStatusFlags.STATUS_FLAG_IN_ALARM, False)
            bits.SetBit(BacnetStatusFlags.STATUS_FLAG_OUT_OF_SERVICE, False)
            bits.SetBit(BacnetStatusFlags.STATUS_FLAG_OVERRIDDEN, False)
            Return bits
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Intercepts storage reads. It answers object-list reads from the live storage, present values
    ''' from the data points, binary status flags as a parsed bit value, object types and system
    ''' status for the server device, and property 152 for the server device from the server COV
    ''' subscriptions. Every other read sets handled False so the storage answers it from stored
    ''' values.
    ''' </summary>
    Private Sub ServerReadOverride(ByVal object_id As BacnetObjectId, ByVal property_id As BacnetPropertyIds, ByVal array_index As UInteger, <Runtime.InteropServices.Out()> ByRef value As IList(Of BacnetValue), <Runtime.InteropServices.Out()> ByRef status As DeviceStorage.ErrorCodes, <Runtime.InteropServices.Out()> ByRef handled As Boolean)
        Try

            Dim myCache As clsCache = HostCacheInstance

            ' Defaults to handled and Good. Branches only replace value, and the final Else or an
            ' exception sets handled back to False.
            handled = True
            value = New BacnetValue(0) {}
            status = DeviceStorage.ErrorCodes.Good

            'objectlist 
            If property_id = BacnetPropertyIds.PROP_OBJECT_LIST AndAlso object_id.Type = BacnetObjectTypes.OBJECT_DEVICE Then
                ' Index 0 returns the object count, index n returns object n-1 (so 3 returns
                ' Objects(2)), and UInt32.MaxValue returns the whole list.
                If array_index = 0UI Then
                    ' Object List length
                    value = {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, CUInt(myBACnetServerStorage.Objects.Length))}
                ElseIf array_index <> UInt32.MaxValue Then
                    value = {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID, New BacnetObjectId(myBACnetServerStorage.Objects(CInt(array_index) - 1).Type, myBACnetServerStorage.Objects(CInt(array_index) - 1).Instance))}
                Else
                    value = GetServerObjectListAll()
                End If


                'present_value 
            ElseIf property_id = BacnetPropertyIds.PROP_PRESENT_VALUE Then
                ' Analog present values are read live from the mapped data point and returned as
                ' REAL, so an integer 7 is returned as 7.0.
                If object_id.Type = BacnetObjectTypes.OBJECT_ANALOG_INPUT OrElse object_id.Type = BacnetObjectTypes.OBJECT_ANALOG_OUTPUT OrElse object_id.Type = BacnetObjectTypes.OBJECT_ANALOG_VALUE Then
                    ' Found by instance alone, relying on the unique numbering from
                    ' SetBACnetServerDatenpunkte. An instance without an entry throws, and the
                    ' Catch then returns handled False.
                    Dim myBACNetServerProperty As clsBACnetServerProperty = myCache.ConfigBACnetServerProperty_Collect.FirstOrDefault(Function(x) x.instance = object_id.Instance)
                    Dim myValue(0) As BacnetValue
                    myValue(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL
                    Select Case myBACNetServerProperty.myDK.valuetyp

                        Case clsDataKonfig.DataKonfigTyp._Integer
                            myValue(0).Value = CType(myBACNetServerProperty.myDK.lastvalueint(True, 1), Double)

                        Case clsDataKonfig.DataKonfigTyp._Bool
                            myValue(0).Value = CType(myBACNetServerProperty.myDK.lastvaluebool(True, 1), Double)

                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            myValue(0).Value = myBACNetServerProperty.myDK.lastvaluenumeric(True, 1)

                        Case Else
                            ' Case others cant handle
                    End Select
                    value = myValue

                ElseIf object_id.Type = BacnetObjectTypes.OBJECT_BINARY_INPUT OrElse object_id.Type = BacnetObjectTypes.OBJECT_BINARY_VALUE Then
                    ' Binary present values are returned as BOOLEAN, True for any non-zero data
                    ' point value.
                    Dim myBACNetServerProperty As clsBACnetServerProperty = myCache.ConfigBACnetServerProperty_Collect.FirstOrDefault(Function(x) x.instance = object_id.Instance)

                    Dim myValue(0) As BacnetValue
                    myValue(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN
                    Select Case myBACNetServerProperty.myDK.valuetyp

                        Case clsDataKonfig.DataKonfigTyp._Integer
                            myValue(0).Value = myBACNetServerProperty.myDK.lastvalueint(True, 1) <> 0

                        Case clsDataKonfig.DataKonfigTyp._Bool
                            myValue(0).Value = myBACNetServerProperty.myDK.lastvaluebool(True, 1) <> 0

                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            myValue(0).Value = myBACNetServerProperty.myDK.lastvaluenumeric(True, 1) <> 0

                    End Select

                    value = myValue
                End If


                ' status flags
            ElseIf (property_id = BacnetPropertyIds.PROP_STATUS_FLAGS AndAlso (object_id.Type = BacnetObjectTypes.OBJECT_BINARY_INPUT OrElse object_id.Type = BacnetObjectTypes.OBJECT_BINARY_OUTPUT OrElse object_id.Type = BacnetObjectTypes.OBJECT_BINARY_VALUE)) Then
                ' Reads the stored status-flags text and parses it as a base-2 number, so a stored
                ' "0100" is returned as 4.
                Dim myStatusFlagProp = myBACnetServerStorage.FindProperty(object_id, property_id)
                If myStatusFlagProp IsNot Nothing Then
                    Dim _value(0) As BacnetValue
                    _value(0).Tag = myStatusFlagProp.Tag
                    _value(0).Value = Convert.ToInt32(myStatusFlagProp.Value(0).ToString(), 2)
                    value = _value
                End If
            ElseIf object_id.Type = BacnetObjectTypes.OBJECT_DEVICE AndAlso object_id.Instance = myBACnetServerStorage.DeviceId AndAlso property_id = BacnetPropertyIds.PROP_PROTOCOL_OBJECT_TYPES_SUPPORTED Then
                ' Object types are recomputed on each read rather than taken from storage.
                Dim bvprp As New BacnetValue
                bvprp.Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING
                bvprp.Value = GetServerObjectTypesSupported()
                value = {bvprp}

            ElseIf object_id.Type = BacnetObjectTypes.OBJECT_DEVICE AndAlso object_id.Instance = myBACnetServerStorage.DeviceId AndAlso property_id = BacnetPropertyIds.PROP_SYSTEM_STATUS Then
                ' System status is always reported as operational.
                Dim bvprp As New BacnetValue
                bvprp.Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED
                bvprp.Value = BacnetDeviceStatus.STATUS_OPERATIONAL
                value = {bvprp}
            ElseIf object_id.Type = BacnetObjectTypes.OBJECT_DEVICE AndAlso object_id.Instance = myBACnetServerStorage.DeviceId AndAlso CInt(property_id) = 152 Then
                ' One octet-string value per server subscription, each holding an encoded COV
                ' subscription.
                Dim myvalues As New List(Of BacnetValue)
                For Each mySubscription As KeyValuePair(Of BacnetObjectId, List(Of ServerSubscription)) In myBACnetServerSubscriptions

                    For Each serversub In mySubscription.Value
                        Dim myEncodeBuffer As New EncodeBuffer
                        Dim mySub = New BacnetCOVSubscription
                        mySub.Recipient = serversub.reciever_address

                        mySub.subscriptionProcessIdentifier = serversub.subscriberProcessIdentifier

                        mySub.monitoredObjectIdentifier = serversub.monitoredObjectIdentifier
                        mySub.monitoredProperty = serversub.monitoredProperty
                        mySub.IssueConfirmedNotifications = serversub.issueConfirmedNotifications
                        ' An expired entry would report -1, so it is clamped to 0 before the
                        ' conversion to UInteger.
                        mySub.TimeRemaining = CUInt(Math.Max(0, serversub.GetTimeRemaining()))
                        mySub.COVIncrement = serversub.covIncrement

                        ASN1.encode_cov_subscription(myEncodeBuffer, mySub)
                        Dim covSubscriptionValue As New BacnetValue
                        covSubscriptionValue.Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_OCTET_STRING
                        covSubscriptionValue.Value = myEncodeBuffer.ToArray
                        myvalues.Add(covSubscriptionValue)

                    Next
                Next
                value = myvalues


            Else
                ' Not handled here, so the storage answers from its own stored values.
                handled = False
            End If
        Catch ex As Exception
            handled = False
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a data point's unit text to a BACnet unit, case-insensitively through ToUpper. For
    ''' example "kWh" becomes KWH and kilowatt-hours, and "m³/h" becomes cubic meters per hour.
    ''' Unknown text gives no units, and an exception (such as a missing unit text) gives -1.
    ''' </summary>
    Public Function BACnetUnitIDfromDK(ByVal myDK As clsDataKonfig) As BacnetUnitsId
        Try
            Dim retunit As BacnetUnitsId = BacnetUnitsId.UNITS_NO_UNITS
            ' Upper-casing merges spellings. "mA" and "MA" both become MA, which maps to
            ' milliamperes, and "mW" and "MW" both map to megawatts.
            Dim unit As String = myDK.Einheit.ToUpper
            Select Case unit
                Case "°C"
                    retunit = BacnetUnitsId.UNITS_DEGREES_CELSIUS

                Case "K"
                    retunit = BacnetUnitsId.UNITS_KELVINS

                Case "BAR"
                    retunit = BacnetUnitsId.UNITS_BARS

                Case "MBAR"
                    retunit = BacnetUnitsId.UNITS_MILLIBARS

                Case "V"
                    retunit = BacnetUnitsId.UNITS_VOLTS

                Case "W"
                    retunit = BacnetUnitsId.UNITS_WATTS

                Case "KW"
                    retunit = BacnetUnitsId.UNITS_KILOWATTS

                Case "MW"
                    retunit = BacnetUnitsId.UNITS_MEGAWATTS

                Case "A"
                    retunit = BacnetUnitsId.UNITS_AMPERES

                Case "MA"
                    retunit = BacnetUnitsId.UNITS_MILLIAMPERES

                Case "KWH"
                    retunit = BacnetUnitsId.UNITS_KILOWATT_HOURS


                Case "MWH"
                    retunit = BacnetUnitsId.UNITS_MEGAWATT_HOURS

                Case "M³/H"
                    retunit = BacnetUnitsId.UNITS_CUBIC_METERS_PER_HOUR

                Case "L/H"
                    retunit = BacnetUnitsId.UNITS_LITERS_PER_HOUR

                Case Else

            End Select
            Return retunit

        Catch ex As Exception
            Return CType(-1, BacnetUnitsId)
        End Try
    End Function

#End Region
#Region "handle"


    ''' <summary>
    ''' All informational logging in this module goes through here with False as the second argument
    ''' of LogInfoAndPush.
    ''' </summary>
    Private Sub LogInfo(ByVal info As String)
        LogInfoAndPush(info, False)
    End Sub

    ''' <summary>
    ''' All error logging in this module goes through here with False as the second argument of
    ''' LogErrorAndPush.
    ''' </summary>
    Private Sub LogError(ByVal ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub
#End Region

End Class
