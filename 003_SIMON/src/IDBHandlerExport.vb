' Declares storage of clsExport entries and their clsExportDataKonfigs: schreibe members, Loesche
' members keyed by sName or ID, and loads. LoadExportDataKonfigs takes a refExport string.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerExport

    Function schreibeExport(Export As SiMon_Classes.clsExport) As Integer
    Function schreibeExportDataKonfig(Export As SiMon_Classes.clsExportDataKonfigs) As Integer
    Function LoescheExport(sName As String) As Integer
    Function LoescheExportDataKonfigs(sName As String) As Integer
    Function LoescheExportDataKonfigsByID(ID As Long) As Integer

    Function LoadExports() As ObservableCollection(Of SiMon_Classes.clsExport)
    Function LoadExportDataKonfigs(refExport As String) As ObservableCollection(Of SiMon_Classes.clsExportDataKonfigs)
End Interface
