''' <summary>
''' Named SiMonModuleID bit masks for startup, reload, redundancy and shutdown, for methods that
''' take a combined module ID, such as IHostModuleFactory's. Each constant is an Or of single flags,
''' so membership is tested with And: (ReloadModules.Load And SiMonModuleID.Formel) &lt;&gt; 0 is
''' True. The classes hold only constants, and the order in which the sets are applied is up to
''' their callers.
''' </summary>
Public Module ModulePayloads
    Public Class InitialisationModules
        ''' <summary>
        ''' Ors all 32 single flags from Communication (1) to OneSignal (2^31), giving 2^32 - 1 =
        ''' 4294967295. Only unknown and Redundanz are left out. A module added to SiMonModuleID is
        ''' not included here unless it is Or-ed in by hand.
        ''' </summary>
        Public Const Load As SiMonModuleID = SiMonModuleID.Communication Or SiMonModuleID.CMI_CGI_ReadNew Or SiMonModuleID.CMI_UDP_Read Or SiMonModuleID.CMI_UDP_Write Or SiMonModuleID.DBCleaner Or SiMonModuleID.DBStack Or SiMonModuleID.Devcon Or SiMonModuleID.Formel Or SiMonModuleID.HostWebSocket Or SiMonModuleID.HostWebsocketConnector Or SiMonModuleID.IO_BACnet Or SiMonModuleID.IO_Beckhoff Or SiMonModuleID.IO_NModBus_Master Or SiMonModuleID.IO_NModbus_Slave Or SiMonModuleID.IO_NModbusConverter Or SiMonModuleID.IO_OPC_Client Or SiMonModuleID.IO_SNMPManager Or SiMonModuleID.IO_KNX Or SiMonModuleID.Lastgang Or SiMonModuleID.Macros Or SiMonModuleID.Mailing Or SiMonModuleID.NeuralNet Or SiMonModuleID.RegelnNew Or SiMonModuleID.RESTApi Or SiMonModuleID.S7 Or SiMonModuleID.SiMon_UDP Or SiMonModuleID.IO_MQTT Or SiMonModuleID.SolarInfo Or SiMonModuleID.WetterSammler Or SiMonModuleID.BasicUDP Or SiMonModuleID.SystemUsage Or SiMonModuleID.OneSignal
    End Class

    Public Class ReloadModules
        ''' <summary>
        ''' Holds 23 flags. Compared with the initialisation set it omits Communication, DBCleaner,
        ''' DBStack, Devcon, HostWebSocket, IO_NModbusConverter, Lastgang, NeuralNet and SolarInfo,
        ''' so a reload using this mask leaves those modules untouched.
        ''' </summary>
        Public Const Load As SiMonModuleID = SiMonModuleID.CMI_CGI_ReadNew Or SiMonModuleID.CMI_UDP_Read Or SiMonModuleID.CMI_UDP_Write Or SiMonModuleID.Formel Or SiMonModuleID.HostWebsocketConnector Or SiMonModuleID.IO_BACnet Or SiMonModuleID.IO_Beckhoff Or SiMonModuleID.IO_NModBus_Master Or SiMonModuleID.IO_NModbus_Slave Or SiMonModuleID.IO_OPC_Client Or SiMonModuleID.IO_SNMPManager Or SiMonModuleID.IO_KNX Or SiMonModuleID.Macros Or SiMonModuleID.Mailing Or SiMonModuleID.RegelnNew Or SiMonModuleID.RESTApi Or SiMonModuleID.S7 Or SiMonModuleID.SiMon_UDP Or SiMonModuleID.IO_MQTT Or SiMonModuleID.WetterSammler Or SiMonModuleID.BasicUDP Or SiMonModuleID.SystemUsage Or SiMonModuleID.OneSignal
        ''' <summary>
        ''' Lists exactly the same flags as Load, so whatever this mask unloads is loaded back;
        ''' editing one needs the same change in the other.
        ''' </summary>
        Public Const Unload As SiMonModuleID = SiMonModuleID.CMI_CGI_ReadNew Or SiMonModuleID.CMI_UDP_Read Or SiMonModuleID.CMI_UDP_Write Or SiMonModuleID.Formel Or SiMonModuleID.HostWebsocketConnector Or SiMonModuleID.IO_BACnet Or SiMonModuleID.IO_Beckhoff Or SiMonModuleID.IO_NModBus_Master Or SiMonModuleID.IO_NModbus_Slave Or SiMonModuleID.IO_OPC_Client Or SiMonModuleID.IO_SNMPManager Or SiMonModuleID.IO_KNX Or SiMonModuleID.Macros Or SiMonModuleID.Mailing Or SiMonModuleID.RegelnNew Or SiMonModuleID.RESTApi Or SiMonModuleID.S7 Or SiMonModuleID.SiMon_UDP Or SiMonModuleID.IO_MQTT Or SiMonModuleID.WetterSammler Or SiMonModuleID.BasicUDP Or SiMonModuleID.SystemUsage Or SiMonModuleID.OneSignal
    End Class

    Public Class RedundancyModules
        ''' <summary>
        ''' 16 (DBCleaner) + 32 (DBStack) + 4294967296 (Redundanz) = 4294967344. Redundanz needs bit
        ''' 32 and appears in no other mask here.
        ''' </summary>
        Public Const LoadOnInit As SiMonModuleID = SiMonModuleID.DBCleaner Or SiMonModuleID.DBStack Or SiMonModuleID.Redundanz
        ''' <summary>
        ''' Same as ReloadModules.Load except that Lastgang and NeuralNet are added and RESTApi is
        ''' left out, 24 flags in all.
        ''' </summary>
        Public Const LoadOnReload As SiMonModuleID = SiMonModuleID.CMI_CGI_ReadNew Or SiMonModuleID.CMI_UDP_Read Or SiMonModuleID.CMI_UDP_Write Or SiMonModuleID.Formel Or SiMonModuleID.HostWebsocketConnector Or SiMonModuleID.IO_BACnet Or SiMonModuleID.IO_Beckhoff Or SiMonModuleID.IO_NModBus_Master Or SiMonModuleID.IO_NModbus_Slave Or SiMonModuleID.IO_OPC_Client Or SiMonModuleID.IO_SNMPManager Or SiMonModuleID.IO_KNX Or SiMonModuleID.Lastgang Or SiMonModuleID.Macros Or SiMonModuleID.Mailing Or SiMonModuleID.NeuralNet Or SiMonModuleID.RegelnNew Or SiMonModuleID.S7 Or SiMonModuleID.SiMon_UDP Or SiMonModuleID.IO_MQTT Or SiMonModuleID.WetterSammler Or SiMonModuleID.BasicUDP Or SiMonModuleID.SystemUsage Or SiMonModuleID.OneSignal
        ''' <summary>
        ''' Identical to LoadOnReload, so a redundancy reload unloads and loads the same modules.
        ''' </summary>
        Public Const UnloadOnReload As SiMonModuleID = SiMonModuleID.CMI_CGI_ReadNew Or SiMonModuleID.CMI_UDP_Read Or SiMonModuleID.CMI_UDP_Write Or SiMonModuleID.Formel Or SiMonModuleID.HostWebsocketConnector Or SiMonModuleID.IO_BACnet Or SiMonModuleID.IO_Beckhoff Or SiMonModuleID.IO_NModBus_Master Or SiMonModuleID.IO_NModbus_Slave Or SiMonModuleID.IO_OPC_Client Or SiMonModuleID.IO_SNMPManager Or SiMonModuleID.IO_KNX Or SiMonModuleID.Lastgang Or SiMonModuleID.Macros Or SiMonModuleID.Mailing Or SiMonModuleID.NeuralNet Or SiMonModuleID.RegelnNew Or SiMonModuleID.S7 Or SiMonModuleID.SiMon_UDP Or SiMonModuleID.IO_MQTT Or SiMonModuleID.WetterSammler Or SiMonModuleID.BasicUDP Or SiMonModuleID.SystemUsage Or SiMonModuleID.OneSignal
    End Class

    Public Class SystemShutdownModules
        ''' <summary>
        ''' Holds 15 flags. Against ReloadModules.Unload it lacks IO_Beckhoff, both NModbus modules,
        ''' IO_OPC_Client, IO_SNMPManager, IO_MQTT, OneSignal and RESTApi.
        ''' </summary>
        Public Const UnloadBeforeRouter As SiMonModuleID = SiMonModuleID.CMI_CGI_ReadNew Or SiMonModuleID.CMI_UDP_Read Or SiMonModuleID.CMI_UDP_Write Or SiMonModuleID.Formel Or SiMonModuleID.HostWebsocketConnector Or SiMonModuleID.IO_BACnet Or SiMonModuleID.IO_KNX Or SiMonModuleID.Macros Or SiMonModuleID.Mailing Or SiMonModuleID.RegelnNew Or SiMonModuleID.S7 Or SiMonModuleID.SiMon_UDP Or SiMonModuleID.WetterSammler Or SiMonModuleID.BasicUDP Or SiMonModuleID.SystemUsage
        ''' <summary>
        ''' 256 (HostWebSocket) + 8388608 (RESTApi) + 32 (DBStack) = 8388896. This mask shares no
        ''' flag with UnloadBeforeRouter.
        ''' </summary>
        Public Const UnloadAfterRouter As SiMonModuleID = SiMonModuleID.HostWebSocket Or SiMonModuleID.RESTApi Or SiMonModuleID.DBStack
    End Class
End Module
