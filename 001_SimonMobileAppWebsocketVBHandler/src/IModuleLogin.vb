' Contract for a module logging in with a security key and a HostAuthenticationType, inheriting
' StatusMessage from IRequestHandler. It offers blocking and task-based forms, each with or
' without an explicit IWebsocket.
Imports WebSockets.Common
Imports SiMon_Classes

Public Interface IModuleLogin
    Inherits IRequestHandler

    Function SendAndWaitForLoginRequest(serviceName As String,
                                        securityKey As String,
                                        authMethod As HostAuthenticationType) As clsHostLoginResultArgs

    ''' <summary>
    ''' With an explicit socket the name parameter is called moduleName, and without one it is
    ''' called serviceName. In both cases it comes right before securityKey.
    ''' </summary>
    Function SendAndWaitForLoginRequest(socket As IWebsocket,
                                        moduleName As String,
                                        securityKey As String,
                                        authMethod As HostAuthenticationType) As clsHostLoginResultArgs

    Function SendAndWaitForLoginRequestAsync(serviceName As String,
                                             securityKey As String,
                                             authMethod As HostAuthenticationType) As Task(Of clsHostLoginResultArgs)

    Function SendAndWaitForLoginRequestAsync(socket As IWebsocket,
                                             moduleName As String,
                                             securityKey As String,
                                             authMethod As HostAuthenticationType) As Task(Of clsHostLoginResultArgs)

End Interface
