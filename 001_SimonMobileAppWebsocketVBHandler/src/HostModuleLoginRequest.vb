''' <summary>
''' Represents a json message containing the request of a connecting module login at the P2P host.
''' </summary>
Public Class HostModuleLoginRequest
    ''' <summary>
    ''' Gets or sets the module name.
    ''' </summary>
    ''' <value>
    ''' The module name.
    ''' </value>
    Public Property ModuleName As String

    ''' <summary>
    ''' Gets or sets the key for a documentation in the back office.
    ''' </summary>
    ''' <value>
    ''' The key.
    ''' </value>
    Public Property ModuleKey As String

    ''' <summary>
    ''' Gets or sets the type of the authentication.
    ''' </summary>
    ''' <value>
    ''' The type of the authentication.
    ''' </value>
    Public Property AuthType As Integer
End Class
