''' <summary>
''' Represents a json message containing the result of a connecting module login request at the P2P host.
''' </summary>
Public Class HostModuleLoginResult
    ''' <summary>
    ''' Gets or sets a value indicating whether the login was successful.
    ''' </summary>
    ''' <value>
    ''' <see langword="true" /> if login is successful; otherwise, <see langword="false" />.
    ''' </value>
    Public Property Success As Boolean

    ''' <summary>
    ''' Gets or sets the service identifier for further identification.
    ''' </summary>
    ''' <value>
    ''' The service ID.
    ''' </value>
    Public Property ServiceID As String
End Class
