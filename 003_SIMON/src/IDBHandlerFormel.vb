' Declares clsFormel storage with a load that takes an Upload flag, LoescheFormel by sName, and
' two schreibe variants, one of them named for sName.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerFormel

    Function LoadFormeln(Optional Upload As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsFormel)
    Function LoescheFormel(sName As String) As Integer
    Function schreibeFormelBySName(Formel As SiMon_Classes.clsFormel) As Integer
    Function schreibeFormel(Formel As SiMon_Classes.clsFormel) As Integer

End Interface
