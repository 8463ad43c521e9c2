' Keeps one shared list of module class types for the host, in the order written. Each entry is a
' Type object, not an instance, so nothing here constructs a module; code that walks the list
' decides what to do with each type.
Imports GarroDor.Instance
''' <summary>
''' Module members are shared, so the list is built once and seen by every caller in the assembly,
''' since the property is Friend. ReadOnly only blocks replacing the list: Add and Remove still
''' change it, and nothing here rejects a type listed twice.
''' </summary>
Public Module HostModules
    ''' <summary>
    ''' Adding a module to this list will register the services and create an instance of it.
    ''' </summary>
    Friend ReadOnly Property HostModuleCollection As List(Of Type) = New List(Of Type) From {GetType(BasicUDPModule),
                         GetType(CommunicationModule),
                         GetType(IO_CMI_CGI_ReadModule),
                         GetType(IO_CMI_UDP_ReadModule),
                         GetType(IO_CMI_UDP_WriteModule),
                         GetType(DBCleanerModule),
                         GetType(DBStackModule),
                         GetType(DevconModule),
                         GetType(FormelModule),
                         GetType(WebSocketModule),
                         GetType(WebsocketConnectorModule),
                         GetType(IO_BACnetModule),
                         GetType(IO_BeckhoffModule),
                         GetType(IO_NModbus_ConverterModule),
                         GetType(IO_NModBus_MasterModule),
                         GetType(IO_NModbus_SlaveModule),
                         GetType(IO_OPC_ClientModule),
                         GetType(IO_SNMPManagerModule),
                         GetType(IO_KNXModule),
                         GetType(LastgangModule),
                         GetType(MacroModule),
                         GetType(MailingModule),
                         GetType(NeuralNetModule),
                         GetType(OneSignalModule),
                         GetType(RedundanzModule),
                         GetType(RegelModule),
                         GetType(RESTApiModule),
                         GetType(IO_S7Module),
                         GetType(SiMonUDPModule),
                         GetType(IO_MQTTModule),
                         GetType(SolarInfoModule),
                         GetType(SystemUsageModule),
                         GetType(WetterSammlerModule)
                         }
End Module
