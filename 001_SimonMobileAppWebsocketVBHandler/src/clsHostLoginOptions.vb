''' <summary>
''' Login settings. By default the websocket is connected and initial data is requested; router
''' forcing, a secure connection, cancellation and status messages are off.
''' </summary>
Public Class clsHostLoginOptions
    ''' <summary>
    ''' gets or sets the waiting time in seconds
    ''' </summary>
    Public Property WaitingTimeInSeconds As Object = 30

    ''' <summary>
    ''' gets or sets whether the connection over the router is forced
    ''' </summary>
    Public Property ForceRouter As Boolean

    ''' <summary>
    ''' gets or sets whether the connection is a secured one
    ''' </summary>
    Public Property IsSecureConnection As Boolean

    ''' <summary>
    ''' gets or sets whether the login may be cancelled
    ''' </summary>
    Public Property IsCancellationAllowed As Boolean

    ''' <summary>
    ''' gets or sets the token to cancel the login
    ''' </summary>
    Public Property CancellationToken As Threading.CancellationToken

    ''' <summary>
    ''' gets or sets whether status messages are sent
    ''' </summary>
    Public Property SendStatusMessages As Boolean

    ''' <summary>
    ''' gets or sets whether the websocket is connected
    ''' </summary>
    Public Property ConnectWebsocket As Boolean = True

    ''' <summary>
    ''' gets or sets the progress receiver
    ''' </summary>
    Public Property Progress As IProgress(Of SiMon_Classes.clsDateString)

    ''' <summary>
    ''' gets or sets whether the initial data is requested on login
    ''' </summary>
    Public Property RequestInitialDataOnLogin As Boolean = True

    ''' <summary>
    ''' sets the cancellation token and allows cancellation
    ''' </summary>
    ''' <param name="token"></param>
    Public Sub SetCancellationToken(token As Threading.CancellationToken)
        ' Setting a token through this method also allows cancellation; assigning
        ' CancellationToken directly leaves IsCancellationAllowed unchanged.
        CancellationToken = token
        IsCancellationAllowed = True
    End Sub
End Class
