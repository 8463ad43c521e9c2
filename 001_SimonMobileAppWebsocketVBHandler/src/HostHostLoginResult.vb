''' <summary>
''' Represents a json message containing the result of a host application login request, connecting with the P2P host.
''' </summary>
Public Class HostHostLoginResult
    ''' <summary>
    ''' Gets or sets a value indicating whether the login was successful.
    ''' </summary>
    ''' <value>
    ''' <see langword="true" /> if login is successful; otherwise, <see langword="false" />.
    ''' </value>
    Public Property Success As Boolean

    ''' <summary>
    ''' Gets or sets the client identifier for further identification.
    ''' </summary>
    ''' <value>
    ''' The client identifier.
    ''' </value>
    Public Property ClientID As String
End Class
