' Declares clsSchemaXAML storage: collection loads with BackUP and isOnline flags, single loads by
' sName, deletion, and schreibeSchemaXAML with an optional DbConnection. LoadSchemaXAMLBySName
' returns a String and also passes a value back through the ByRef _titel.
Imports System.Collections.ObjectModel
Imports System.Data.Common

Public Interface IDBHandlerXAMLSchema

    Function LoadSchemataXAML(Optional BackUP As Boolean = False,
                              Optional isOnline As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsSchemaXAML)
    Function schreibeSchemaXAML(SchemaXAML As SiMon_Classes.clsSchemaXAML, Optional DBConn As DbConnection = Nothing) As Integer
    Function LoadSchemaXAMLBySName(sName As String, ByRef _titel As String) As String
    Function LoadSchemaXAMLBySNameAsClass(sName As String) As SiMon_Classes.clsSchemaXAML
    Function LoadAllSchemaXAML() As ObservableCollection(Of SiMon_Classes.clsSchemaXAML)
    Function DeleteSchemaBySName(sName As String) As Integer
End Interface
