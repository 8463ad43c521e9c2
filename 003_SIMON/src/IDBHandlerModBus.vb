' Declares storage for clsConfigNModBusMaster and clsConfigNModbusSlave configurations, plus the
' clsConfigNModbusDKAddr entries of one slave. readConfigModBustSlaveDKAddr takes the slave object
' itself rather than a name. Only the master read takes an _onlyActive flag.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerModBus

#Region "Modbus"

    Function schreibeConfigNModBusSlave(config As SiMon_Classes.clsConfigNModbusSlave) As Integer
    Function schreibeConfigNModBusMaster(Config As SiMon_Classes.clsConfigNModBusMaster) As Integer
    Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsConfigNModBusMaster)
    Function readConfigModBusSlave() As ObservableCollection(Of SiMon_Classes.clsConfigNModbusSlave)
    Function readConfigModBustSlaveDKAddr(refObj As SiMon_Classes.clsConfigNModbusSlave) As ObservableCollection(Of SiMon_Classes.clsConfigNModbusDKAddr)

    Function DeleteSingleConfigModBusMasterFromDB(modbusMaster As SiMon_Classes.clsConfigNModBusMaster) As Integer
    Function DeleteSingleConfigModbusSlaveFromDB(modbusSlave As SiMon_Classes.clsConfigNModbusSlave) As Integer
#End Region


End Interface
