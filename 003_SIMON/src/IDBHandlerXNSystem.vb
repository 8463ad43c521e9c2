' Declares reading and writing of the XNSystem settings table, its history table and the stored
' database version. Every data method takes an optional DBConnectionType that defaults to Config,
' except the two history methods, which default to History, so a caller must pass the type
' explicitly to reach another database. Write and update methods return Integer, and the load
' methods return ObservableCollection instances.
Imports System.Collections.ObjectModel
Imports SiMon_Classes

Public Interface IDBHandlerXNSystem
    Property DBVersion As String

    Function schreibeXNSystem(xnSys As clsXNSystem, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Function schreibeXNSystemHistory(xnSys As clsXNSystemHistory, Optional ConnType As DBConnectionType = DBConnectionType.History) As Integer
    Function LoadXNSystem(Optional ConnType As DBConnectionType = DBConnectionType.Config) As ObservableCollection(Of clsXNSystem)
    Function LoadXNSystemHistory(Optional ConnType As DBConnectionType = DBConnectionType.History) As ObservableCollection(Of clsXNSystemHistory)

    Function ReadTableXNSystemVarTXT(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String
    Function ReadFromXNSystem(_bez As String, Optional _defaultValue As String = "", Optional ConnType As DBConnectionType = DBConnectionType.Config) As String
    Function updatexnsystem(_name As String, _value As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

    ''' <summary>
    ''' setDBVersion takes the version as a plain string, but getDBVersion returns a whole
    ''' clsXNSystem record.
    ''' </summary>
    Function setDBVersion(_newVersion As String, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
    Function getDBVersion(Optional ConnType As DBConnectionType = DBConnectionType.Config) As clsXNSystem
    Function UpdateLastDatabaseUpdateDate(Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer


    Sub SetXNSystemVariables()

End Interface
