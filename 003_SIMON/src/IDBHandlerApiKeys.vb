' Declares API key storage: an upsert returning an ID, a listing, a check by Guid, single deletion
' and deletion of expired keys.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerApiKeys

    'API KEYS
    Function UpsertApiKeyReturningID(key As SiMon_Classes.clsApiKey) As Integer
    Function ReadApiKeys() As ObservableCollection(Of SiMon_Classes.clsApiKey)
    Function CheckApiKeyValid(keyValue As Guid, ByRef key As SiMon_Classes.clsApiKey) As Boolean
    Function DeleteSingleApiKey(key As SiMon_Classes.clsApiKey) As Integer
    Function DeleteExpiredKeys() As Integer

End Interface
