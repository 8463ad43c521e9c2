' Declares loading of clsFilterIN entries, LoescheFilterIN by ID and schreibeFilterINByID.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerFilterIN

    Function LoadFilterIN() As ObservableCollection(Of SiMon_Classes.clsFilterIN)
    Function LoescheFilterIN(ID As Long) As Integer
    Function schreibeFilterINByID(Filter As SiMon_Classes.clsFilterIN) As Integer
End Interface
