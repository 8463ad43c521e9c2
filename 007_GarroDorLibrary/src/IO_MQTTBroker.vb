' Connects an MQTT broker to the cache's data configurations in both directions. InitializeObject
' connects, subscribes to each read topic and attaches the message and disconnect handlers. Each
' incoming payload is parsed by the target's value type and written through the cache's database
' when it differs from the last value. For write addresses, the ValueChanged event of the linked
' data configuration publishes its last value to the configured topic, and DoSubscriptions
' publishes it once right away. One semaphore guards creating, reconnecting, publishing and
' disposing the shared client, and stopWorkAsync detaches everything before disconnecting.
Imports System.Globalization
Imports MQTTnet
Imports MQTTnet.Internal
Imports SiMon_Classes


Public Class IO_MQTTBroker

    ''' <summary>
    ''' Created lazily by DoMQTTClientConnect or PushMessage2Broker, and set to Nothing by
    ''' stopWorkAsync so a later push builds a fresh client.
    ''' </summary>
    Private myMQTTClient As MQTTnet.MqttClient
    Private Systemname As String = "[MQTT]"
    ''' <summary>
    ''' Generated once per instance, so every reconnect presents the same client id to the broker.
    ''' </summary>
    Private myMQTTClientID As String = ""
    Private MyConfig As clsConfigMQTTBroker = Nothing
    Dim MyCancellationToken As Threading.CancellationToken = Nothing
    ''' <summary>
    ''' Not reentrant, so DoMQTTClientConnect never takes it: PushMessage2Broker and
    ''' HandleDisconnect call it while already holding the lock, and a second WaitAsync there would
    ''' deadlock.
    ''' </summary>
    Private ReadOnly _ClientLock As New Threading.SemaphoreSlim(1, 1)
    ' Held once, so RemoveHandler finds the handler that AddHandler attached: each AddressOf of
    ' this Function makes a new delegate.
    Private ReadOnly _PushHandler As System.ComponentModel.PropertyChangedEventHandler = AddressOf PushMessage2Broker

    Private ReadOnly _Cache As clsCache
    Private ReadOnly _HostModules As IHostModuleFactory
    ''' <summary>
    ''' Failures here are logged, not thrown, so a caller still gets an object even if setup went
    ''' wrong.
    ''' </summary>
    Public Sub New(cache As clsCache,
                   hostModules As IHostModuleFactory,
                   config As clsConfigMQTTBroker,
                   sysname As String, ctoken As Threading.CancellationToken)
        Try
            If Not String.IsNullOrEmpty(sysname) Then Systemname = sysname
            _Cache = cache
            _HostModules = hostModules

            MyConfig = config
            myMQTTClientID = $"SiMonMQTTClient{Guid.NewGuid}"
            MyCancellationToken = ctoken
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Matches read addresses by exact string equality with the incoming topic, so one message can
    ''' update several configurations. Payloads that fail to parse are dropped silently. The work is
    ''' synchronous, so a completed task is returned.
    ''' </summary>
    Public Function HandleMessageReceived(args As MqttApplicationMessageReceivedEventArgs) As Task
        For Each item In MyConfig.ReadAddrs.Where(Function(x) x.Topic = args.ApplicationMessage.Topic)
            If item.DataKonfig Is Nothing Then Continue For
            Dim value As String = args.ApplicationMessage.ConvertPayloadToString
            Select Case item.DataKonfig.valuetyp

                Case clsDataKonfig.DataKonfigTyp._Bool
                    Dim newvalue As Integer = 0
                    ' The en-US culture makes the parse independent of the host locale, so "1.5"
                    ' always uses a decimal point.
                    If Integer.TryParse(value, CultureInfo.CreateSpecificCulture("en-US"), newvalue) Then
                        ' Any nonzero integer counts as true, so "7" is stored as 1. A text
                        ' payload such as "true" fails Integer.TryParse and is ignored.
                        If newvalue <> 0 Then newvalue = 1
                        If item.DataKonfig.lastvaluebool <> CBool(newvalue) Then
                            ' The value goes in the argument slot for its type: fourth for
                            ' integer, fifth for bool, sixth for numeric, seventh for text. The
                            ' other slots get zero or empty.
                            _Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.DataKonfig, item.DataKonfig.valuetyp, Date.Now, 0, newvalue, 0, "")
                        End If
                    End If
                Case clsDataKonfig.DataKonfigTyp._Integer
                    Dim newvalue As Integer = 0
                    If Integer.TryParse(value, CultureInfo.CreateSpecificCulture("en-US"), newvalue) Then
                        If item.DataKonfig.lastvalueint <> newvalue Then
                            _Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.DataKonfig, item.DataKonfig.valuetyp, Date.Now, newvalue, 0, 0, "")
                        End If
                    End If
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    Dim newvalue As Double = 0
                    If Double.TryParse(value, CultureInfo.CreateSpecificCulture("en-US"), newvalue) Then
                        If item.DataKonfig.lastvaluenumeric <> newvalue Then
                            _Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.DataKonfig, item.DataKonfig.valuetyp, Date.Now, 0, 0, newvalue, "")
                        End If
                    End If
                Case clsDataKonfig.DataKonfigTyp._String
                    ' Unlike the numeric cases, text and XAML values are written on every message,
                    ' with no comparison to the last value.
                    _Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.DataKonfig, item.DataKonfig.valuetyp, Date.Now, 0, 0, 0, value)

                Case clsDataKonfig.DataKonfigTyp._XAML
                    _Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.DataKonfig, item.DataKonfig.valuetyp, Date.Now, 0, 0, 0, value)


            End Select


        Next


        Return Task.CompletedTask

    End Function

    ''' <summary>
    ''' The handlers are removed first, so the disconnect below does not start a reconnect through
    ''' HandleDisconnect. An unsubscribe failure is logged per topic, and the loop goes on to the
    ''' next one.
    ''' </summary>
    Public Async Function stopWorkAsync() As Task

        Try
            RemoveHandler myMQTTClient.DisconnectedAsync, AddressOf Me.HandleDisconnect
            RemoveHandler myMQTTClient.ApplicationMessageReceivedAsync, AddressOf HandleMessageReceived
            Dim factory = New MqttClientFactory()

            For Each actaddr In MyConfig.ReadAddrs
                Dim TopicFilter As String = actaddr.Topic
                Dim unsubscribeOptions = factory.CreateUnsubscribeOptionsBuilder().WithTopicFilter(TopicFilter).Build()
                Try
                    Await myMQTTClient.UnsubscribeAsync(unsubscribeOptions, System.Threading.CancellationToken.None)
                Catch ex As Exception
                    LogError(ex)
                End Try
            Next

            For Each actwaddr In MyConfig.WriteAddrs
                Try
                    ' This must be the stored delegate: removing a new AddressOf would leave the
                    ' attached handler in place.
                    If actwaddr.DataKonfig IsNot Nothing Then RemoveHandler actwaddr.DataKonfig.ValueChanged, _PushHandler
                Catch ex As Exception

                End Try

            Next
            ' Taking the lock lets a publish already in progress finish before the client is
            ' disposed.
            Await _ClientLock.WaitAsync()
            Try
                Await myMQTTClient.TryDisconnectAsync()
                myMQTTClient.Dispose()
                myMQTTClient = Nothing
            Catch
            Finally
                _ClientLock.Release()
            End Try
        Catch ex As Exception
            LogError(ex)
        End Try

        Return
    End Function

    ''' <summary>
    ''' This runs after each successful connect and reconnect. Callers run it outside the lock,
    ''' because the initial push below goes through PushMessage2Broker, which takes the lock.
    ''' </summary>
    Private Async Function DoSubscriptions() As System.Threading.Tasks.Task

        Dim mqttFactory As MQTTnet.MqttClientFactory = New MQTTnet.MqttClientFactory

        For Each actaddr In MyConfig.ReadAddrs
            Dim TopicFilter As String = actaddr.Topic
            Dim subscribeOptions As MQTTnet.MqttClientSubscribeOptions = mqttFactory.CreateSubscribeOptionsBuilder().WithTopicFilter(TopicFilter).Build()
            Dim subscribeResult = Await myMQTTClient.SubscribeAsync(subscribeOptions, System.Threading.CancellationToken.None)
        Next

        For Each actwaddr In MyConfig.WriteAddrs
            If actwaddr.DataKonfig IsNot Nothing Then
                ' Removing before adding keeps exactly one handler per configuration, however many
                ' reconnects call this.
                RemoveHandler actwaddr.DataKonfig.ValueChanged, _PushHandler
                AddHandler actwaddr.DataKonfig.ValueChanged, _PushHandler
                ' A Nothing event argument is accepted, because PushMessage2Broker only looks at
                ' the sender.
                Await PushMessage2Broker(actwaddr.DataKonfig, Nothing)
            End If
        Next


    End Function


    ''' <summary>
    ''' Returns at once unless the sender is a clsDataKonfig. It reconnects on demand, and a failed
    ''' connect throws out of here while Finally still releases the lock. Every write address whose
    ''' DKName equals the sender's sName is published: two such addresses give two messages.
    ''' </summary>
    Public Async Function PushMessage2Broker(ByVal sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) As Task
        Dim m As clsDataKonfig = TryCast(sender, clsDataKonfig)
        If m Is Nothing Then Exit Function
        Dim mqttFactory As MQTTnet.MqttClientFactory = New MQTTnet.MqttClientFactory

        Await _ClientLock.WaitAsync()
        Try
        If myMQTTClient Is Nothing Then
            myMQTTClient = mqttFactory.CreateMqttClient()
        End If

        ' This connect path uses the same options as the initial connect.
        If myMQTTClient.IsConnected = False Then
            Dim connres = Await DoMQTTClientConnect()
        End If

        For Each actwaddr In MyConfig.WriteAddrs.Where(Function(x) x.DKName = m.sName)

            ' Create a message
            Dim applicationMessage = New MqttApplicationMessageBuilder() _
            .WithTopic(actwaddr.Topic) _
            .WithPayload(actwaddr.DataKonfig.LastValue) _
            .Build()

            ' Publish the message
            Await myMQTTClient.PublishAsync(applicationMessage, Threading.CancellationToken.None)

        Next
        Finally
            _ClientLock.Release()
        End Try


    End Function


    ''' <summary>
    ''' A connect exception is only logged. Subscriptions happen only when connected, but both
    ''' client handlers are attached in either case.
    ''' </summary>
    Public Async Function InitializeObject() As Task


        Try
            Await DoMQTTClientConnect()
        Catch ex As Exception
            LogError(ex)
        End Try

        If myMQTTClient.IsConnected Then
            LogInfoForHostStartUpAndPush($"{Systemname} success connection to {MyConfig.IPadresse}:{MyConfig.Port}")
            Await DoSubscriptions()
        Else
            LogInfoForHostStartUpAndPush($"{Systemname} error starting connection to {MyConfig.IPadresse}:{MyConfig.Port}")
        End If

        AddHandler myMQTTClient.ApplicationMessageReceivedAsync, AddressOf HandleMessageReceived
        AddHandler myMQTTClient.DisconnectedAsync, AddressOf HandleDisconnect


    End Function
    ''' <summary>
    ''' It reconnects under the lock only when the client is missing or down, so a duplicate event
    ''' does no second connect. A connect exception propagates after the lock is released.
    ''' </summary>
    Public Async Function HandleDisconnect(args As MqttClientDisconnectedEventArgs) As Task
        LogInfoAndPush($"{Systemname} disconnected event {args.ReasonString}")
        Await _ClientLock.WaitAsync()
        Try
            If myMQTTClient Is Nothing OrElse Not myMQTTClient.IsConnected Then Await DoMQTTClientConnect()
        Finally
            _ClientLock.Release()
        End Try

        If myMQTTClient.IsConnected Then
            LogInfoForHostStartUpAndPush($"{Systemname} success connection to {MyConfig.IPadresse}:{MyConfig.Port}")
            Await DoSubscriptions()
        Else
            LogInfoForHostStartUpAndPush($"{Systemname} error starting connection to {MyConfig.IPadresse}:{MyConfig.Port}")
        End If
    End Function

    ''' <summary>
    ''' The options are rebuilt from the configuration on every call, so changed settings apply at
    ''' the next reconnect.
    ''' </summary>
    Private Async Function DoMQTTClientConnect() As Task(Of MqttClientConnectResult)

        Dim mqttFactory As MQTTnet.MqttClientFactory = New MQTTnet.MqttClientFactory
        If myMQTTClient Is Nothing Then
            myMQTTClient = mqttFactory.CreateMqttClient()
        End If

        Dim ipadresse As String = MyConfig.IPadresse

        ' TLS is used only when the setting converts to 1. Only TLS 1.3 is offered. A revoked
        ' certificate stops the handshake; a revocation status that cannot be fetched does not.
        Dim ischeckTLS As Boolean = (MyConfig.TLS = 1)

        Dim mqttClientTlsOptions As MqttClientTlsOptions
        If ischeckTLS Then

            mqttClientTlsOptions = New MqttClientTlsOptionsBuilder().UseTls(ischeckTLS) _
                .WithSslProtocols(Security.Authentication.SslProtocols.Tls13) _
                .WithCertificateValidationHandler(Function(e) e.SslPolicyErrors = Net.Security.SslPolicyErrors.None OrElse (e.SslPolicyErrors = Net.Security.SslPolicyErrors.RemoteCertificateChainErrors AndAlso e.Chain.ChainStatus.All(Function(c) c.Status = Security.Cryptography.X509Certificates.X509ChainStatusFlags.RevocationStatusUnknown OrElse c.Status = Security.Cryptography.X509Certificates.X509ChainStatusFlags.OfflineRevocation))) _
                .Build()
        Else
            mqttClientTlsOptions = New MqttClientTlsOptionsBuilder().UseTls(ischeckTLS).Build()
        End If


        Dim mqttClientOptions As MQTTnet.MqttClientOptions
        ' Credentials are added only for a non-empty username, and the password is passed on as
        ' stored.
        If String.IsNullOrEmpty(MyConfig.Username) Then
            'Default MQTT Client Connection 
            mqttClientOptions = New MqttClientOptionsBuilder().WithTlsOptions(mqttClientTlsOptions).WithTcpServer(ipadresse, MyConfig.Port, Net.Sockets.AddressFamily.Unspecified).Build()
        Else
            'Default MQTT Client Connection with User- /Passwordcheck
            mqttClientOptions = New MqttClientOptionsBuilder().WithTlsOptions(mqttClientTlsOptions).WithTcpServer(ipadresse, MyConfig.Port, Net.Sockets.AddressFamily.Unspecified).WithCredentials(MyConfig.Username, MyConfig.Pass).Build()
        End If

        mqttClientOptions.ClientId = myMQTTClientID
        ' The default is 3.1.0. Only the exact strings "500" and "311" select 5.0.0 or 3.1.1, so
        ' an empty or unknown value stays at 3.1.0.
        mqttClientOptions.ProtocolVersion = Formatter.MqttProtocolVersion.V310
        If MyConfig.ProtocollVersion = "500" Then
            mqttClientOptions.ProtocolVersion = Formatter.MqttProtocolVersion.V500
        ElseIf MyConfig.ProtocollVersion = "311" Then
            mqttClientOptions.ProtocolVersion = Formatter.MqttProtocolVersion.V311
        End If

        ' Connect uses CancellationToken.None, so the token saved in the constructor does not cut
        ' it short.
        Return Await myMQTTClient.ConnectAsync(mqttClientOptions, System.Threading.CancellationToken.None)

    End Function

End Class
