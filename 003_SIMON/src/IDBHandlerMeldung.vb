' Declares clsMeldung storage: schreibeMeldung, a load that takes an Upload flag, and
' LoescheMeldung by sName.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerMeldung

    Function schreibeMeldung(Meldung As SiMon_Classes.clsMeldung) As Integer
    Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsMeldung)
    Function LoescheMeldung(sName As String) As Integer

End Interface
