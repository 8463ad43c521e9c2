Imports System.Collections.ObjectModel

''' <summary>
''' Declares the storage operations for websocket connectors and for their read and write entry
''' lists, which are keyed by a refsname string; the interface does not fix what the Integer results
''' mean.
''' </summary>
Public Interface IDBHandlerWebsocketConnector

    Function schreibeWebsocketConnector(WebsocketConnector As SiMon_Classes.clsHostWebsocketConnector) As Integer
    ''' <summary>
    ''' An ObservableCollection raises change notifications, so a view bound to the returned
    ''' collection updates when connectors are later added to or removed from it.
    ''' </summary>
    Function LoadWebsocketConnector() As ObservableCollection(Of SiMon_Classes.clsHostWebsocketConnector)
    Function DeleteWebsocketConnector(WebsocketConnector As SiMon_Classes.clsHostWebsocketConnector) As Integer

    ''' <summary>
    ''' Reads and writes are stored per connector under refsname, and are deleted as a whole set by
    ''' that name.
    ''' </summary>
    Function schreibeWebsocketConnectorReads(inputReads As List(Of SiMon_Classes.clsHostWebsocketRead), refsname As String) As Integer
    Function LoadWebsocketConnectorReads(refsname As String) As List(Of SiMon_Classes.clsHostWebsocketRead)
    Function DeleteWebsocketConnectorReads(refsname As String) As Integer

    Function schreibeWebsocketConnectorWrites(inputWrites As List(Of SiMon_Classes.clsHostWebsocketWrite), refsname As String) As Integer
    Function LoadWebsocketConnectorWrites(refsname As String) As List(Of SiMon_Classes.clsHostWebsocketWrite)
    Function DeleteWebsocketConnectorWrites(refsname As String) As Integer
End Interface
