Imports WebSockets.Common

Public Class clsWSInitInfo
    ''' <summary>
    ''' gets or sets the targetIP
    ''' </summary>
    Public Property targetIP As String = ""
    ''' <summary>
    ''' gets or sets the targetport
    ''' </summary>
    Public Property targetPort As Integer = 80
    ''' <summary>
    ''' gets ro sets the targetChannel
    ''' </summary>
    Public Property targetChannel As String = "simon"
    ''' <summary>
    ''' gets or sest the networkname to access
    ''' </summary>
    Public Property networkname As String = ""
    ''' <summary>
    ''' gets or sets information for a host
    ''' </summary>
    ''' <returns></returns>
    Public Property isHost As Boolean = False
    ''' <summary>
    ''' gets or sets the logger
    ''' </summary>
    ''' <returns></returns>
    Public Property logginObj As WebSocketLogger = Nothing

    ''' <summary>
    ''' gets or sets whether this is a remote connection
    ''' </summary>
    ''' <returns></returns>
    Public Property isRemoteConnection As Boolean = False


    ''' <summary>
    ''' gets or sets if the creation of a routerconnection is forced, with identifymessage
    ''' </summary>
    ''' <returns></returns>
    Public Property forceRouterConnection As Boolean = False

    ''' <summary>
    ''' gets or sets whether connection must be a secured one
    ''' </summary>
    ''' <returns></returns>
    Public Property UseSecureConnection As Boolean = False

    ''' <summary>
    ''' gets or sets list of networks that are allowed to access this network
    ''' </summary>
    ''' <returns></returns>
    Public Property AllowedCrossNetworks As String = "*"

    ''' <summary>
    ''' gets the url based on all settings
    ''' </summary>
    ''' <returns></returns>
    Public Function GetWSURL() As String
        ' wss is used only when UseSecureConnection and isRemoteConnection are both set; a local
        ' connection stays on ws even when security is requested.
        Dim wsprefix As String = If(UseSecureConnection AndAlso isRemoteConnection, "wss", "ws")

        Return $"{wsprefix}://{targetIP}:{targetPort}/{targetChannel}"
    End Function
End Class
