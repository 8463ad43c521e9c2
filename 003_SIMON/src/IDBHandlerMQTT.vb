' Declares writing and reading of clsConfigMQTTBroker entries, with the read returning an
' ObservableCollection.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerMQTT

    Function writeConfigMQTTBroker(Config As SiMon_Classes.clsConfigMQTTBroker) As Integer
    Function readConfigMQTTBroker() As ObservableCollection(Of SiMon_Classes.clsConfigMQTTBroker)

End Interface
