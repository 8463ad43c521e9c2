' Declares SNMP manager configuration storage. Managers are read as a collection, and their read
' and write items are read separately by refsname. Writes and deletes take a clsConfigSNMPManager.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerSNMP

    Function readConfigSNMP() As ObservableCollection(Of SiMon_Classes.clsConfigSNMPManager)
    Function readConfigSNMPReadAdd(refsname As String) As ObservableCollection(Of SiMon_Classes.clsConfigSNMPManagerItem)
    Function readConfigSNMPWriteAdd(refsname As String) As ObservableCollection(Of SiMon_Classes.clsConfigSNMPManagerItem)
    Function writeConfigSNMP(snmpManager As SiMon_Classes.clsConfigSNMPManager) As Integer
    Function DeleteSingleConfigSNMP(snmpManager As SiMon_Classes.clsConfigSNMPManager) As Integer
End Interface
