' Defines the shared cache a database layer reads from. It covers history and image settings,
' changed-datakonfig and Lastgang queues, and websocket connectors. It also holds AES password,
' salt and cipher.
Imports SIMON
Imports SiMon_Classes
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Security


Namespace Global.SIMON

Public Interface IDBCache
    Property NoHistory As Boolean
    Property BilderDestPath As String
    ''' <summary>
    ''' ConcurrentDictionary and BlockingCollection let several threads add and take entries without
    ''' extra locking.
    ''' </summary>
    Property DKChangedList As ConcurrentDictionary(Of String, String)
    Property LastgangCollection As BlockingCollection(Of SiMon_Classes.clsLastgang)

    Property CachedWebsocketConnectors As ObservableCollection(Of Simon_MobileAppWebsocketVBHandler.clsWebsocketConnectorMatch)
    Property AES_Pass As SecureString
    Property AES_Salt As SecureString
    Property xNetAES As CryptWithSalt
End Interface

End Namespace
