' Declares load, Loesche and schreibe members for clsMacroVorlage and clsMacro entries, where
' LoadMacros takes a required nurAktiv flag.
Imports System.Collections.ObjectModel
Imports System.Data.Common

Public Interface IDBHandlerMacro

    Function LoadMacroVorlagen() As ObservableCollection(Of SiMon_Classes.clsMacroVorlage)
    Function LoadMacros(nurAktiv As Boolean) As ObservableCollection(Of SiMon_Classes.clsMacro)
    Function LoescheMacroVorlage(sName As String) As Integer
    Function LoescheMacro(sName As String) As Integer
    ''' <summary>
    ''' The ForImport variants accept an optional DbConnection that defaults to Nothing, so callers
    ''' may supply a connection of their own.
    ''' </summary>
    Function schreibeMacroVorlageForImport(MacroVorlage As SiMon_Classes.clsMacroVorlage, Optional DBConn As DbConnection = Nothing) As Integer

    Function schreibeMacroVorlage(MacroVorlage As SiMon_Classes.clsMacroVorlage) As Integer
    Function schreibeMacro(Macro As SiMon_Classes.clsMacro) As Integer
    Function schreibeMacroForImport(Macro As SiMon_Classes.clsMacro, Optional DBConn As DbConnection = Nothing) As Integer
End Interface
