' Declares schreibe, read and DeleteSingle members for clsConfigApiClass and clsConfigApiMethod
' entries, each kind with its own set.
Imports System.Collections.ObjectModel
Imports System.Security

Public Interface IDBHandlerAPI

    Function schreibeConfigApiClass(Config As SiMon_Classes.clsConfigApiClass) As Integer
    Function schreibeConfigApiMethod(Config As SiMon_Classes.clsConfigApiMethod) As Integer

    ''' <summary>
    ''' Reads return an ObservableCollection, which raises change notifications when callers add or
    ''' remove items.
    ''' </summary>
    Function readConfigApiClassFromDB() As ObservableCollection(Of SiMon_Classes.clsConfigApiClass)
    Function readConfigApiMethodFromDB() As ObservableCollection(Of SiMon_Classes.clsConfigApiMethod)

    Function DeleteSingleApiClassFromDB(ApiClass As SiMon_Classes.clsConfigApiClass) As Integer
    Function DeleteSingleApiMethodFromDB(ApiMethod As SiMon_Classes.clsConfigApiMethod) As Integer
End Interface
