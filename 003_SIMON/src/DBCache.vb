Imports System.Collections.Concurrent
Imports SiMon_Classes
Imports System.Collections.ObjectModel

''' <summary>
''' Shared state handed out through IDBCache. Each instance starts with its own empty
''' collections.
''' </summary>
Public Class DBCache
    Implements IDBCache
    ''' <summary>
    ''' wenn keine history eroutdatet werden soll
    ''' </summary>
    ''' <returns></returns>
    Public Property NoHistory As Boolean Implements IDBCache.NoHistory
    ''' <summary>
    ''' Pfad zum simon Verzeichnis
    ''' </summary>
    ''' <returns></returns>
    Public Property BilderDestPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SIMON") Implements IDBCache.BilderDestPath
    ''' <summary>
    ''' hier werden sobald sich ein DK ändert die sName + die änderungszeit in der internen systemeigenschaft geschrieben und per externem thread verarbeitet
    ''' </summary>
    ''' <returns></returns>
    Public Property DKChangedList As New ConcurrentDictionary(Of String, String) Implements IDBCache.DKChangedList
    ''' <summary>
    ''' alle Lastgangsobjekte, die aktualisiert werden müssen
    ''' </summary>
    ''' <returns></returns>
    Public Property LastgangCollection As New BlockingCollection(Of clsLastgang) Implements IDBCache.LastgangCollection
    ''' <summary>
    ''' alle aktuell Verbundenen Clients (Websockets)
    ''' </summary>
    ''' <returns></returns>
    Public Property CachedWebsocketConnectors As New ObservableCollection(Of Simon_MobileAppWebsocketVBHandler.clsWebsocketConnectorMatch) Implements IDBCache.CachedWebsocketConnectors

    Public Property AES_Pass As Security.SecureString = SecureStrings.ConvertToSecureString("<AES_PASSWORD>") Implements IDBCache.AES_Pass
    Public Property AES_Salt As Security.SecureString = SecureStrings.ConvertToSecureString("<AES_SALT>") Implements IDBCache.AES_Salt

    Public Property xNetAES As CryptWithSalt Implements IDBCache.xNetAES

End Class
