' Declares clsBilder storage: deletion by ID, a collection load with Upload and withBinary flags
' that default to False, and a single load by ID.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerBilder

    Function schreibeBild(Bild As SiMon_Classes.clsBilder) As Integer
    Function DeleteBildByID(ID As Long) As Integer
    Function LoadBilder(Optional Upload As Boolean = False, Optional withBinary As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsBilder)
    Function LoadBildWithBinaryByID(_id As Long) As SiMon_Classes.clsBilder
End Interface
