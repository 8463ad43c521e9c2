''' <summary>
''' Represents a json message containing the request of a host application trying to login with the P2P host.
''' </summary>
Public Class HostHostLoginRequest
    ''' <summary>
    ''' Gets or sets the hostname.
    ''' </summary>
    ''' <value>
    ''' The hostname.
    ''' </value>
    Public Property HostName As String = String.Empty
    ''' <summary>
    ''' Gets or sets the key for a documentation in the back office.
    ''' </summary>
    ''' <value>
    ''' The key.
    ''' </value>
    Public Property Key As String = String.Empty
    ''' <summary>
    ''' Gets or sets the host version number.
    ''' </summary>
    ''' <value>
    ''' The host version number string.
    ''' </value>
    Public Property HostVersion As String = String.Empty

End Class
