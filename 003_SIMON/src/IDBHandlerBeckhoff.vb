' Declares reading, writing and single deletion of clsConfigBeckhoffNet entries, with writes and
' deletes returning Integer.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerBeckhoff

    Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of SiMon_Classes.clsConfigBeckhoffNet)
    Function WriteConfigBeckhoffToDB(beckhoffInstance As SiMon_Classes.clsConfigBeckhoffNet) As Integer
    Function DeleteSingleConfigBeckhoffFromDB(beckhoffInstance As SiMon_Classes.clsConfigBeckhoffNet) As Integer
End Interface
