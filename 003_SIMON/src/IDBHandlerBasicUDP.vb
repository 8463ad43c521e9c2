' Declares load, schreibeBasicUDP and delete-by-sName members for clsBasicUDP entries.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerBasicUDP

    Function DeleteBasicUDPBySName(sName As String) As Integer
    Function LoadBasicUDP() As ObservableCollection(Of SiMon_Classes.clsBasicUDP)
    Function schreibeBasicUDP(Data As SiMon_Classes.clsBasicUDP) As Integer
End Interface
