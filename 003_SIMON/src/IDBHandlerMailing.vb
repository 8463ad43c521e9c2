' Declares clsMail storage: LoescheMail by sName, schreibeMail, an import variant of it, and a
' load of all entries.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerMailing

    Function LoescheMail(sName As String) As Integer
    Function schreibeMail(Mail As SiMon_Classes.clsMail) As Integer
    Function schreibeMailForImport(Mail As SiMon_Classes.clsMail) As Integer
    Function LoadAllMailing() As ObservableCollection(Of SiMon_Classes.clsMail)

End Interface
