' Declares clsWWWSchema storage: deletion and single load by sName, a collection load with an
' isOnline flag that defaults to False, and schreibeWWWSchema.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerWWWSchema

    Function DeleteWWWSchemaBySName(sName As String) As Integer
    Function LoadWWWSchemataBySName(sName As String) As SiMon_Classes.clsWWWSchema
    Function LoadWWWSchemata(Optional isOnline As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsWWWSchema)
    Function schreibeWWWSchema(Schema As SiMon_Classes.clsWWWSchema) As Integer
End Interface
