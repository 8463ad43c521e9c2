' Declares storage for KNX net configurations and for KNX read and write data entries. Read and
' write entries share the clsConfigKNXData type, so the member called, not the type passed,
' decides which set is used. Only the net read takes an _onlyActive flag, which defaults to False.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerKNX

    Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsConfigKNXNet)
    Function readConfigKNXrfromDB() As ObservableCollection(Of SiMon_Classes.clsConfigKNXData)
    Function readConfigKNXwfromDB() As ObservableCollection(Of SiMon_Classes.clsConfigKNXData)

    Function writeConfigKNXNETtoDB(knxNet As SiMon_Classes.clsConfigKNXNet) As Integer
    Function writeConfigKNXReadtoDB(knxRead As SiMon_Classes.clsConfigKNXData) As Integer
    Function writeConfigKNXWritetoDB(knxWrite As SiMon_Classes.clsConfigKNXData) As Integer

    Function DeleteSingleConfigKNXNetFromDB(knxNet As SiMon_Classes.clsConfigKNXNet) As Integer
    Function DeleteSingleConfigKNXReadFromDB(knxRead As SiMon_Classes.clsConfigKNXData) As Integer
    Function DeleteSingleConfigKNXWriteFromDB(knxWrite As SiMon_Classes.clsConfigKNXData) As Integer
End Interface
