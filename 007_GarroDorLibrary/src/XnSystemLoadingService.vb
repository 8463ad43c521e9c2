' Copies XNSystem configuration values into two shared host objects at startup: the general
' clsCache and the websocket cache that holds instance and network data.
' LoadDataAndSetCacheProperties is the only public entry point and calls each settings group in a
' fixed order; the IO group is split further into weather, CMI, ModBus, SNMP and OPC. Most values
' are passed on as the raw strings read from the store, with the second argument of
' ReadFromXNSystem as the fallback. The IO loaders wrap most reads in their own Try blocks and
' fall back to fixed values. The earlier groups have no exception handling, so a bad value there
' stops the load.
Imports Simon_MobileAppWebsocketVBHandler
Imports SIMON
Imports SiMon_Classes

Public Class XnSystemLoadingService
    Implements IXnSystemLoadingService

    ''' <summary>
    ''' Receives most settings; the instance is owned by the caller and shared with the rest of the
    ''' host.
    ''' </summary>
    Private ReadOnly _Cache As clsCache
    ''' <summary>
    ''' Receives the instance name and the redundancy, UDP and router network settings.
    ''' </summary>
    Private ReadOnly _WebsocketCache As Simon_MobileAppWebsocketVBHandler.IHostWebsocketCache
    ''' <summary>
    ''' The source of every value this class loads.
    ''' </summary>
    Private ReadOnly _XnSystemDBHandler As SIMON.IDBHandlerXNSystem

    ' Constructor injection of required host classes
    Public Sub New(cache As clsCache, websocketCache As IHostWebsocketCache, xnSystemDBHandler As IDBHandlerXNSystem)
        ' The arguments are not checked, so a Nothing argument only fails once loading starts.
        _Cache = cache
        _WebsocketCache = websocketCache
        _XnSystemDBHandler = xnSystemDBHandler
    End Sub


    ' main function - to load the data of the DB and setting all properties
    Public Sub LoadDataAndSetCacheProperties() Implements IXnSystemLoadingService.LoadDataAndSetCacheProperties

        ' Only the IO loaders catch exceptions; an exception from any group called before
        ' LoadIOSettings, or from the weather settings, stops all groups after it.
        LoadBasicSettings()
        LoadNetworkSettings()
        LoadSMSSettings()
        LoadEmailSettings()
        LoadDBStackSettings()
        LoadIOSettings()

    End Sub

    'load basic xn_system settings to the cache
    Private Sub LoadBasicSettings()
        ' The second argument is the value used when the setting is absent.
        _Cache.fehlerprot = _XnSystemDBHandler.ReadFromXNSystem(enumXNSysCfg.fehlerprotokoll.ToString("F"), "0")
        ' TryParse writes into the cache property; on a non-numeric value such as "yes" it stores
        ' 0, which disables the cleaner.
        Integer.TryParse(_XnSystemDBHandler.ReadFromXNSystem(enumXNSysCfg.DBCleaner_istaktiv.ToString("F"), "0"), _Cache.DBCleanerIstAktiv)
        _Cache.allgmacrocode = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.macrocode.ToString("F"))
        _Cache.SystemUsageCPUUsageInterval = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.CPUUsageInterval.ToString("F"), _defaultValue:="0")
    End Sub


    ' load network settings to the websocket component
    ' there can be more than one network card configured on the machine -> "IPs" can contain multiple IPs which are sperated by ";"
    ' for example "192.168.3.41;192.168.8.33;192.168.5.22"
    Private Sub LoadNetworkSettings()

        With _WebsocketCache

            ' The instance type is fixed rather than read from the store.
            .InstanceType = clsSiMonInstanz.InstanzTyp.XNSystem
            .InstanceName = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.iname.ToString("F"), _defaultValue:="")

            With .RedundancyInfo
                ' The semicolon-separated list is stored as one unsplit string.
                .IPs = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.redundanz_ip.ToString("F"))
            End With

            With .UDPInfo
                .CachedIPs = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.tudp.ToString("F"))
                .ListenIP = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.udplisten.ToString("F"), _defaultValue:="0.0.0.0")
            End With

            'RouterInfo
            With .RouterInfo
                ' One read feeds both RouterInfo.TargetNetwork and _Cache.TDB, so the two stay the
                ' same.
                Dim _targetCrossNetwork As String = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.tdb.ToString("F"))
                .TargetNetwork = _targetCrossNetwork
                _Cache.TDB = _targetCrossNetwork

                .AllowedCrossNetworks = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.AllowedCrossNetworks.ToString("F"))
                .TargetRouter = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.targetrouter.ToString("F"), _defaultValue:="router.example")
                .Port = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.routerport.ToString("F"), _defaultValue:="80")
                .AllowedRouterNetworkSetting = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.router_allowednetworks.ToString("F"))

                Dim _routerIsActive As Integer = 0
                ' Any nonzero integer becomes True, so "2" enables the router and "0" disables it;
                ' a non-numeric value leaves RouterIsActive unchanged, and a missing value falls
                ' back to "1", enabling it.
                If Integer.TryParse(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.router_istaktiv.ToString("F"), _defaultValue:="1"), _routerIsActive) Then .RouterIsActive = CBool(_routerIsActive)
                Dim _connectionIsSecure As Integer = 0
                ' Same rule as the router flag: nonzero means secure, unparsable leaves the
                ' property as it was, and missing means secure.
                If Integer.TryParse(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.router_connection_is_secure.ToString("F"), _defaultValue:="1"), _connectionIsSecure) Then .ConnectionIsSecure = CBool(_connectionIsSecure)

            End With

        End With

    End Sub

    ' load sms settings to the cache
    Private Sub LoadSMSSettings()

        ' Stored as the raw strings read, with no fallback value supplied.
        _Cache.SMSUser = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.sms_user.ToString("F"))
        _Cache.SMSPwd = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.sms_pwd.ToString("F"))
        _Cache.SMSCustID = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.sms_custid.ToString("F"))

    End Sub

    ' load email settings to the cache
    Private Sub LoadEmailSettings()
        _Cache.email_user = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.email_user.ToString("F"))
        _Cache.email_box = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.email_box.ToString("F"))
        _Cache.email_host = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.email_host.ToString("F"))
        _Cache.email_pass = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.email_pass.ToString("F"))
        ' The port is kept exactly as read; no numeric conversion happens here.
        _Cache.email_port = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.email_port.ToString("F"))
        _Cache.email_ssl = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.email_ssl.ToString("F"))
    End Sub

    ' load all dbstack settings to the cache
    Private Sub LoadDBStackSettings()
        ' Only the exact string "1" enables grouping; "true" or "2" gives False.
        _Cache.dbstack_GroupData = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.dbstack_GroupData.ToString("F"), _defaultValue:="0") = "1"
        ' Convert.ToInt32 throws on a non-numeric value, and with no Try here the load stops,
        ' including all IO settings.
        _Cache.dbstack_WaitingForCancelDelayMS = System.Convert.ToInt32(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.dbstack_WaitingForCancelDelayMS.ToString("F"), _defaultValue:="1000"))
        _Cache.dbstack_ConsumeLoopDelayMS = System.Convert.ToInt32(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.dbstack_ConsumeLoopDelayMS.ToString("F"), _defaultValue:="10"))
        _Cache.dbstack_UseExecuteBlocks = System.Convert.ToInt32(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.dbstack_UseExecuteBlocks.ToString("F"), _defaultValue:="0")) = "1"
    End Sub


    ' load all settings concerning external IO
    Private Sub LoadIOSettings()
        ' Each IO loader runs in sequence; all except the weather loader catch their own failures.
        LoadWetterSettings()
        LoadCMISettings()
        LoadModBusSettings()
        LoadSNMPSettings()
        LoadOPCSettings()
    End Sub


    'load config regarding the weather
    Private Sub LoadWetterSettings()
        ' Unlike the other IO loaders, these reads have no Try, so an exception here stops the
        ' rest of the IO loading.
        _Cache.WetterSammeln = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.wetter_istaktiv.ToString("F"), _defaultValue:="0")
        _Cache.WetterInterval = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.wetter_interval.ToString("F"), _defaultValue:="3600")
    End Sub

    'load config regarding cmi - technisat
    Private Sub LoadCMISettings()
        Try
            'read data for config as UDP-Server
            _Cache.ConfigUDPCMIRead_aktiv = _XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.cancmiread_aktiv.ToString("F"), _defaultValue:="0")
            ' A failed TryParse would leave 0, so the port is reset to 5441; a stored "abc"
            ' therefore yields 5441.
            If Not Integer.TryParse(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.cancmiread_port.ToString("F"), _defaultValue:=5441), _Cache.ConfigUDPCMIRead_port) Then _Cache.ConfigUDPCMIRead_port = 5441
        Catch
            ' Only the active flag is reset; the port keeps whatever value it held before.
            _Cache.ConfigUDPCMIRead_aktiv = 0
        End Try

        Try
            'read data for config as UDP-Client
            _Cache.ConfigUDPCMIWrite_aktiv = CInt(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.cancmiwrite_aktiv.ToString("F"), _defaultValue:="0"))
            If Not Integer.TryParse(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.cancmiwrite_port.ToString("F"), _defaultValue:=5441), _Cache.ConfigUDPCMIWrite_port) Then _Cache.ConfigUDPCMIWrite_port = 5441
        Catch
            _Cache.ConfigUDPCMIWrite_aktiv = 0
        End Try

        Try
            'read app settings for reachability and write
            If Not Integer.TryParse(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.cancmiwrite_resendinterval.ToString("F"), _defaultValue:=60), _Cache.ConfigUDPCMIWrite_ResendIntervalSeconds) Then _Cache.ConfigUDPCMIWrite_ResendIntervalSeconds = 60
        Catch
            _Cache.ConfigUDPCMIWrite_ResendIntervalSeconds = 60
        End Try
    End Sub

    'load config regarding modbus
    Private Sub LoadModBusSettings()
        Try
            'read data as ModBusMaster
            _Cache.ConfigNModBusMaster_aktiv = CInt(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.NModBusMaster_aktiv.ToString("F"), _defaultValue:="0"))
        Catch
            _Cache.ConfigNModBusMaster_aktiv = 0
        End Try

        Try
            'read data as ModBusSlave
            _Cache.ConfigNModBusSlave_aktiv = CInt(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.NModBusSlave_aktiv.ToString("F"), _defaultValue:="0"))
        Catch
            _Cache.ConfigNModBusSlave_aktiv = 0
        End Try
    End Sub

    'load settings regarding SNMP
    Private Sub LoadSNMPSettings()
        Try
            'SNMPManagerConfig
            _Cache.ConfigSNMPManager_active = CInt(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.SNMPManager_activ.ToString("F"), _defaultValue:="0"))
        Catch
            _Cache.ConfigSNMPManager_active = 0
        End Try
    End Sub

    'load settings regarding OPC
    Private Sub LoadOPCSettings()
        Try
            'OPRClientConfig
            _Cache.ConfigOPCClient_Active = CInt(_XnSystemDBHandler.ReadFromXNSystem(_bez:=enumXNSysCfg.OPCClient_activ.ToString("F"), _defaultValue:="0"))
        Catch
            _Cache.ConfigOPCClient_Active = 0
        End Try
    End Sub
End Class
