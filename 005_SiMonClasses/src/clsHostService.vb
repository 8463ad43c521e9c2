''' <summary>
''' Holds an identifier text and a Guid; neither is checked here.
''' </summary>
Public Class clsHostService

    ''' <summary>
    ''' Used to identify the service e.g MSMQ, Websocket, between all modules
    ''' </summary>
    Public Property ServiceIdentifier As String

    Public Property ServiceID As Guid

End Class
