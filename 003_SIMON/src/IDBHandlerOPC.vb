' Declares OPC client configuration storage. Clients are read as a collection, while their read
' and write items are loaded separately by the client's refsname. Writes and deletes take a
' clsConfigOPCClient.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerOPC

    Function readConfigOPCClient() As ObservableCollection(Of SiMon_Classes.clsConfigOPCClient)
    Function readConfigOPCClientReadAdd(refsname As String) As ObservableCollection(Of SiMon_Classes.clsConfigOPCClientItem)
    Function readConfigOPCClientWriteAdd(refsname As String) As ObservableCollection(Of SiMon_Classes.clsConfigOPCClientItem)
    Function writeConfigOPCClient(opcClient As SiMon_Classes.clsConfigOPCClient) As Integer
    Function DeleteSingleConfigOPCCLient(opcClient As SiMon_Classes.clsConfigOPCClient) As Integer
End Interface
