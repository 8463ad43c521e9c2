''' <summary>
''' Drives host reloads and redundancy switch-overs by running the injected services in a fixed
''' order. ReloadHost first asks CheckIfReloadAllowed, then unloads a fixed set of modules, reloads
''' system data and the cache, rebuilds DK write pipelines, refreshes the websocket cache and loads
''' the modules again. The redundancy paths either load modules and start the router client, or
''' unload modules, cancel on-startup triggers and stop the router client. The time service gets
''' OnReload before module changes, and FinishReload follows only in LoadHostModules. Each public
''' method catches every exception and logs it instead of rethrowing.
''' </summary>
Public Class HostReloadService
    Implements IHostReloadService

    ''' <summary>
    ''' All seven dependencies are set only by the constructor and never reassigned; the class keeps
    ''' no other state between calls.
    ''' </summary>
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _IniOutput As SiMon_Classes.clsIniOutput
    Private ReadOnly _Webcache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache
    Private ReadOnly _HostModules As IHostModuleFactory
    Private ReadOnly _HostTimeService As IHostTimeService
    Private ReadOnly _XnSystemLoadingService As IXnSystemLoadingService
    Private ReadOnly _DkWritePipelineFactory As SIMON.IDKWritePipelineFactory

    ''' <summary>
    ''' Stores the references as given, with no null checks, so a Nothing argument fails only when a
    ''' method that uses it runs.
    ''' </summary>
    Public Sub New(cache As clsCache, iniOutput As SiMon_Classes.clsIniOutput, webcache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache, hostModules As IHostModuleFactory, hostTimeService As IHostTimeService, xnSystemLoadingService As IXnSystemLoadingService, dkWritePipelineFactory As SIMON.IDKWritePipelineFactory)
        _Cache = cache
        _IniOutput = iniOutput
        _Webcache = webcache
        _HostModules = hostModules
        _HostTimeService = hostTimeService
        _XnSystemLoadingService = xnSystemLoadingService
        _DkWritePipelineFactory = dkWritePipelineFactory
    End Sub

    Private Sub LoadDatakonfigPipelines()
        ' Pipelines are built from whatever dictionary the cache holds at call time, which is why
        ' ReloadHost calls this only after LoadCache.
        Dim datakonfigCollection = _Cache.NewDKCacheDictionary
        _DkWritePipelineFactory.GenerateWriteActions(datakonfigCollection)
    End Sub

    Private Sub TryToCancelOnStartupTriggers()
        ' False means not every on-startup task stopped in time; the result is only logged, with
        ' no retry, and execution goes on.
        Dim cancelled = _HostTimeService.CancelOnStartupTriggers()
        If Not cancelled Then
            LogError(New Exception("Cancel OnStartupTasks: Not all Tasks were cancelled in time. There might happen double triggers."), False, False)
        End If
    End Sub

    Private Function CheckIfReloadAllowed() As Boolean
        With _Cache
            With _Webcache
                ' The nested With blocks add nothing here; redundancy state comes from the
                ' websocket cache and the mode flag from the Redundanz module.
                Dim info = .RedundancyInfo

                ' If the lookup gives Nothing, the next line throws; inside ReloadHost that is
                ' caught and logged, so no reload happens.
                Dim [module] As RedundanzModule = _HostModules.Modules_TryGetSingle(SiMonModuleID.Redundanz)
                ' Without redundancy mode any host may reload; with it only the master may, so a
                ' host running redundancy as standby gets False.
                If Not [module].RedundanzModeRunning Then
                    Return True
                Else
                    Return info.IsRedundancyMaster()
                End If
            End With
        End With
    End Function


    Public Async Function UnloadForRedundanz() As Task Implements IHostReloadService.UnloadForRedundanz
        Try
            ' Signals the time service before the modules go down; this path never calls
            ' FinishReload.
            _HostTimeService.OnReload()

            ' This set differs from UnloadHostModules: it includes Lastgang and NeuralNet but not
            ' RESTApi, so RESTApi is left untouched here.
            Await _HostModules.Modules_CallUnLoad(
                SiMonModuleID.CMI_CGI_ReadNew Or
                    SiMonModuleID.CMI_UDP_Read Or
                    SiMonModuleID.CMI_UDP_Write Or
                    SiMonModuleID.Formel Or
                    SiMonModuleID.HostWebsocketConnector Or
                    SiMonModuleID.IO_BACnet Or
                    SiMonModuleID.IO_Beckhoff Or
                    SiMonModuleID.IO_NModBus_Master Or
                    SiMonModuleID.IO_NModbus_Slave Or
                    SiMonModuleID.IO_OPC_Client Or
                    SiMonModuleID.IO_SNMPManager Or
                    SiMonModuleID.IO_KNX Or
                    SiMonModuleID.Lastgang Or
                    SiMonModuleID.Macros Or
                    SiMonModuleID.Mailing Or
                    SiMonModuleID.NeuralNet Or
                    SiMonModuleID.RegelnNew Or
                    SiMonModuleID.S7 Or
                    SiMonModuleID.SiMon_UDP Or
                    SiMonModuleID.IO_MQTT Or
                    SiMonModuleID.WetterSammler Or
                    SiMonModuleID.BasicUDP Or
                    SiMonModuleID.SystemUsage Or
                    SiMonModuleID.OneSignal,
                Nothing
                )

            ' Startup triggers are cancelled only after the modules have been unloaded; a partial
            ' cancel is logged, not retried.
            TryToCancelOnStartupTriggers()

            Dim wsModule As WebSocketModule = _HostModules.Modules_TryGetSingle(SiMonModuleID.HostWebSocket)
            ' The router client is stopped last; a failure here, including a Nothing module, is
            ' logged by the Catch below while the earlier steps stay done.
            wsModule.unloadRouterClient()
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Function

    Private Async Function UnloadHostModules() As Task
        ' Uses the same set as LoadHostModules, so every module unloaded here is loaded again;
        ' Lastgang and NeuralNet are not in it and stay as they are.
        Await _HostModules.Modules_CallUnLoad(
            SiMonModuleID.CMI_CGI_ReadNew Or
                SiMonModuleID.CMI_UDP_Read Or
                SiMonModuleID.CMI_UDP_Write Or
                SiMonModuleID.Formel Or
                SiMonModuleID.HostWebsocketConnector Or
                SiMonModuleID.IO_BACnet Or
                SiMonModuleID.IO_Beckhoff Or
                SiMonModuleID.IO_NModBus_Master Or
                SiMonModuleID.IO_NModbus_Slave Or
                SiMonModuleID.IO_OPC_Client Or
                SiMonModuleID.IO_SNMPManager Or
                SiMonModuleID.IO_KNX Or
                SiMonModuleID.Macros Or
                SiMonModuleID.Mailing Or
                SiMonModuleID.RegelnNew Or
                SiMonModuleID.RESTApi Or
                SiMonModuleID.S7 Or
                SiMonModuleID.SiMon_UDP Or
                SiMonModuleID.IO_MQTT Or
                SiMonModuleID.WetterSammler Or
                SiMonModuleID.BasicUDP Or
                SiMonModuleID.SystemUsage Or
                SiMonModuleID.OneSignal,
            Nothing
        )
    End Function

    Private Async Function LoadHostModules() As Task
        ' OnReload and FinishReload bracket the load; if Modules_CallLoad throws, FinishReload is
        ' skipped and the exception reaches ReloadHost's Catch.
        _HostTimeService.OnReload()

        Await _HostModules.Modules_CallLoad(
                SiMonModuleID.CMI_CGI_ReadNew Or
                    SiMonModuleID.CMI_UDP_Read Or
                    SiMonModuleID.CMI_UDP_Write Or
                    SiMonModuleID.Formel Or
                    SiMonModuleID.HostWebsocketConnector Or
                    SiMonModuleID.IO_BACnet Or
                    SiMonModuleID.IO_Beckhoff Or
                    SiMonModuleID.IO_NModBus_Master Or
                    SiMonModuleID.IO_NModbus_Slave Or
                    SiMonModuleID.IO_OPC_Client Or
                    SiMonModuleID.IO_SNMPManager Or
                    SiMonModuleID.IO_KNX Or
                    SiMonModuleID.Macros Or
                    SiMonModuleID.Mailing Or
                    SiMonModuleID.RegelnNew Or
                    SiMonModuleID.RESTApi Or
                    SiMonModuleID.S7 Or
                    SiMonModuleID.SiMon_UDP Or
                    SiMonModuleID.IO_MQTT Or
                    SiMonModuleID.WetterSammler Or
                    SiMonModuleID.BasicUDP Or
                    SiMonModuleID.SystemUsage Or
                    SiMonModuleID.OneSignal,
                Nothing
                )

        _HostTimeService.FinishReload()
    End Function

    Public Async Function ReloadHost() As Task Implements IHostReloadService.ReloadHost
        Try
            With _Cache
                With _Webcache
                    With _IniOutput
                        ' Status messages are passed to LogError wrapped in new Exception objects,
                        ' so they are reported the same way as real errors.
                        LogError(New Exception("Trying to reload host"), False, False)

                        Dim isReloadAllowed = CheckIfReloadAllowed()
                        LogError(New Exception("Is reload allowed? " & isReloadAllowed.ToString), False, False)

                        ' When reload is not allowed, nothing is unloaded or loaded and the method
                        ' ends after the two log entries.
                        If isReloadAllowed Then
                            Await UnloadHostModules()

                            LogInfo("[SYSTEM] reloading system", False, False)

                            ' These steps run strictly in sequence; an exception at any of them
                            ' skips the rest, leaving the modules unloaded, and is logged by the
                            ' Catch.
                            _XnSystemLoadingService.LoadDataAndSetCacheProperties()
                            _Cache.LoadCache(_IniOutput)

                            LoadDatakonfigPipelines()

                            Call _Webcache.LoadAfterCacheReload(_Cache)

                            Await LoadHostModules()

                            LogInfo("[SYSTEM] reloading system done", False, False)
                        End If
                    End With
                End With
            End With
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Function

    Public Async Function FullReloadForRedundanz(Optional unloadAllModules As Boolean = False) As Task Implements IHostReloadService.FullReloadForRedundanz
        Try
            ' The redundancy client is fetched first; if it is Nothing, the skipPingTimer
            ' assignment below throws and the Catch logs it, so with unloadAllModules True the
            ' unload is skipped.
            Dim rcClient = _Webcache.GetRedundancyClient()

            ' No FinishReload follows in this method, and with unloadAllModules True,
            ' UnloadForRedundanz calls OnReload a second time.
            _HostTimeService.OnReload()

            'load necessary for redundanz transfer
            Dim modulesToLoad As SiMonModuleID =
                        SiMonModuleID.CMI_CGI_ReadNew Or
                            SiMonModuleID.CMI_UDP_Read Or
                            SiMonModuleID.CMI_UDP_Write Or
                            SiMonModuleID.Formel Or
                            SiMonModuleID.HostWebsocketConnector Or
                            SiMonModuleID.IO_BACnet Or
                            SiMonModuleID.IO_Beckhoff Or
                            SiMonModuleID.IO_NModBus_Master Or
                            SiMonModuleID.IO_NModbus_Slave Or
                            SiMonModuleID.IO_OPC_Client Or
                            SiMonModuleID.IO_SNMPManager Or
                            SiMonModuleID.Lastgang Or
                            SiMonModuleID.Macros Or
                            SiMonModuleID.Mailing Or
                            SiMonModuleID.NeuralNet Or
                            SiMonModuleID.RegelnNew Or
                            SiMonModuleID.S7 Or
                            SiMonModuleID.SiMon_UDP Or
                            SiMonModuleID.IO_MQTT Or
                            SiMonModuleID.WetterSammler Or
                            SiMonModuleID.BasicUDP Or
                            SiMonModuleID.SystemUsage Or
                            SiMonModuleID.OneSignal

            ' The load set omits IO_KNX and RESTApi. With False, these modules load and the router
            ' client starts; with True, both are skipped, the ping flag is reset, then everything
            ' is unloaded.
            If Not unloadAllModules Then
                Await _HostModules.Modules_CallLoad(modulesToLoad, Nothing)

                Dim wsModule As WebSocketModule = _HostModules.Modules_TryGetSingle(SiMonModuleID.HostWebSocket)

                wsModule.InitRouterClient()
            End If

            'skip ping timer is necessary for redundanz transfer
            rcClient.skipPingTimer = False

            'unload removed Modules
            If unloadAllModules Then
                ' UnloadForRedundanz has its own Catch, so its failures are logged there and never
                ' reach this method's handler.
                Await UnloadForRedundanz()
            End If
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Function

End Class
