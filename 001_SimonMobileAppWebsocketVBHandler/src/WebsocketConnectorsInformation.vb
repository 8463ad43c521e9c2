''' <summary>
''' Wraps a connector collection, created empty with each instance.
''' </summary>
Public Class WebsocketConnectorsInformation
    Public Property Clients As New WebsocketConnectorCollection
End Class
