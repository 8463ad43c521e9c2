Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Opc.Ua
Imports Opc.Ua.Client
Imports SiMon_Classes
Imports SiMon_Classes.CSharp
Imports SiMon_Common
Imports GarroDor.Instance

''' <summary>
''' Connects to one OPC UA server described by a clsConfigOPCClient and moves values both ways
''' between server nodes and clsDataKonfig items. The constructor starts session creation, and once
''' that completes one subscription monitors each read address. Notifications go, with their factor,
''' to the NModbus converter module for storing. ValueChanged on each write-address DK triggers a
''' write of the scaled value to its node. stopWork detaches these handlers and closes the session,
''' which stays Nothing until creation completes.
''' </summary>
Public Class OPCClient
    ReadOnly _Cache As clsCache
    ReadOnly _HostModules As IHostModuleFactory
    Private clientConfig As clsConfigOPCClient

    Private clientSession As Session
    Private appConfig As ApplicationConfiguration
#Region "Module references"
    ''' <summary>
    ''' Resolved through the host module factory on every access, so OnItemValue uses whatever
    ''' module the factory returns at notification time.
    ''' </summary>
    Public ReadOnly Property NModBusConverter As IO_NModbus_ConverterModule
        Get
            Return CType(_HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule)
        End Get
    End Property
#End Region

    Public Sub New(cache As clsCache, hostModules As IHostModuleFactory, config As clsConfigOPCClient)
        _Cache = cache
        _HostModules = hostModules
        clientConfig = config

        Dim createTask = CreateSessionAsync(config)
        ' If session creation faults, it is only logged; the completion continuation below then
        ' never runs, so this client gets no subscription and no write handlers.
        createTask.ContinueWith(Sub(t) LogError(t.Exception), TaskContinuationOptions.OnlyOnFaulted)
        createTask.ContinueWith(Sub(session)
                                                    ' Until this assignment clientSession is Nothing,
                                                    ' and stopWork then only removes handlers.
                                                    clientSession = session.Result

                                                    ' Copies the session's default subscription settings
                                                    ' and overrides only the publishing interval with
                                                    ' config.Interval.
                                                    Dim subscription As Subscription = New Subscription(clientSession.DefaultSubscription) With {
                                                                      .PublishingInterval = config.Interval
                                                                 }

                                                    Dim list As List(Of MonitoredItem) = New List(Of MonitoredItem)()

                                                    For Each item In config.ReadAddrs
                                                        Dim monitoredItem As New MonitoredItem() With {
                                                            .StartNodeId = item.NodeID
                                                        }
                                                        ' Every item shares OnItemValue, which finds its
                                                        ' config entry again by matching the item's node ID.
                                                        AddHandler monitoredItem.Notification, AddressOf OnItemValue
                                                        list.Add(monitoredItem)
                                                    Next

                                                    subscription.AddItems(list)

                                                    clientSession.AddSubscription(subscription)

                                                    ' Create registers the subscription and its items on
                                                    ' the server; it follows AddSubscription so the
                                                    ' subscription belongs to this session.
                                                    subscription.Create()

                                                    For Each item In config.WriteAddrs
                                                        ' Write handlers are attached only after the
                                                        ' subscription exists, so DK changes made before the
                                                        ' session is ready are not sent.
                                                        AddHandler item.DK.ValueChanged, AddressOf WriteValue2IO
                                                    Next

                                                End Sub, TaskContinuationOptions.OnlyOnRanToCompletion)
    End Sub

    Private Sub OnCertificateValidation(validator As CertificateValidator, e As CertificateValidationEventArgs)
        'THIS IS AN UNSAFE CONFIGURATION. DO NOT USE IN PROD!
        If e.[Error].StatusCode = StatusCodes.BadCertificateUntrusted Then
            e.Accept = True
        End If
    End Sub

    Public Sub WriteValue2IO(sender As Object, e As PropertyChangedEventArgs)
        Dim DKWrite As clsDataKonfig = CType(sender, clsDataKonfig)
        ' Matches by DK name; if several write entries share a name, only the first is used.
        Dim configItem = clientConfig.WriteAddrs.Where(Function(x) x.DKName = DKWrite.sName)
        If configItem.Count = 0 Then Exit Sub

        Dim item = configItem(0)

        Dim value As DataValue = New DataValue()

        Select Case item.DK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Integer
                ' Integer and numeric values are scaled by Faktor; for example, lastvalueint 12
                ' with Faktor 10 writes 120.
                value.Value = DKWrite.lastvalueint * item.Faktor
            Case clsDataKonfig.DataKonfigTyp._Bool
                ' Any nonzero value becomes True.
                value.Value = DKWrite.lastvaluebool <> 0
            Case clsDataKonfig.DataKonfigTyp._Numeric
                value.Value = DKWrite.lastvaluenumeric * item.Faktor
            Case clsDataKonfig.DataKonfigTyp._String
                value.Value = DKWrite.lastvaluetext
            Case Else
                ' Unsupported types clear the value, and the check below then skips the write.
                value = Nothing
        End Select

        If PortingFromFramework.IsNothing(value) = True Then Exit Sub

        Dim request As WriteValueCollection = New WriteValueCollection()
        Dim results As StatusCodeCollection = Nothing
        Dim diagnosticInfos As DiagnosticInfoCollection = Nothing

        request.Add(New WriteValue() With {
            .NodeId = item.NodeID,
            .Value = value,
            .AttributeId = Attributes.Value
        })

        Try
            ' Writes the Value attribute of one node synchronously; a non-Good first status is
            ' logged, not retried.
            ClientSession.Write(Nothing, request, results, diagnosticInfos)
            If results IsNot Nothing AndAlso results.Count > 0 AndAlso results(0) <> StatusCodes.Good Then
                LogError("OPC write " & item.DKName & ": " & results(0).ToString())
            End If
        Catch ex As Exception
            LogError("OPC write " & item.DKName & ": " & ex.ToString())
        End Try
    End Sub

    Private Sub OnItemValue(item As MonitoredItem, e As MonitoredItemNotificationEventArgs)
        Dim configItem = clientConfig.ReadAddrs.FirstOrDefault(Function(x) x.NodeID = item.StartNodeId)
        If configItem Is Nothing Then Exit Sub
        ' DequeueValues takes the queued values from the item, and only the first of them is
        ' passed to the converter.
        Dim dataValues As IList(Of DataValue) = item.DequeueValues()
        NModBusConverter.WriteValue2DB(configItem.DK, dataValues(0).Value, configItem.Faktor)
    End Sub

    Public Sub stopWork()
        ' appConfig is assigned in the synchronous part of CreateSessionAsync, so it is set by the
        ' time a constructed client reaches here.
        RemoveHandler appConfig.CertificateValidator.CertificateValidation, AddressOf OnCertificateValidation
        For Each item In clientConfig.WriteAddrs
            RemoveHandler item.DK.ValueChanged, AddressOf WriteValue2IO
        Next
        If ClientSession Is Nothing Then Exit Sub
        ' Handlers are removed from the items of the first subscription, which is the one the
        ' constructor adds.
        For Each item In ClientSession.Subscriptions(0).MonitoredItems
            RemoveHandler item.Notification, AddressOf OnItemValue
        Next
        ClientSession.Close()
    End Sub

    Private Async Function CreateSessionAsync(config As clsConfigOPCClient) As Task(Of Session)
        appConfig = New Opc.Ua.ApplicationConfiguration()
        appConfig.ApplicationName = "GarroDor"
        appConfig.ApplicationType = ApplicationType.Client
        appConfig.CertificateValidator = New Opc.Ua.CertificateValidator()
        appConfig.ClientConfiguration = New Opc.Ua.ClientConfiguration()
        AddHandler appConfig.CertificateValidator.CertificateValidation, AddressOf OnCertificateValidation

        Dim useSecurity As Boolean = False

        Dim selectedEndpoint = CoreClientUtils.SelectEndpoint(config.EndPoint, useSecurity, 15000)
        Dim endpointConfig = EndpointConfiguration.Create(appConfig)
        Dim endPoint = New ConfiguredEndpoint(Nothing, selectedEndpoint, endpointConfig)
        ' Creating the OPC-UA Session
        Dim opcsession = Await Session.Create(appConfig, endPoint, False, config.Bez, 60 * 1000, New UserIdentity(New AnonymousIdentityToken()), Nothing)
        Return opcsession
    End Function


End Class
