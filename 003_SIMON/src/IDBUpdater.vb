''' <summary>
''' Exposes clsDBUpdate entries, a database version check and automatic database updating.
''' </summary>
Public Interface IDBUpdater
    ReadOnly Property DatabaseUpdates As List(Of clsDBUpdate)

    Function CheckDatabaseVersion(Optional ignoreVersionMismatch As Boolean = False) As Integer
    Function AutoUpdateDatabases() As Integer
End Interface
