Imports System.Security
Imports System.Net
Imports SiMon_Classes
Imports WebSockets.Common

''' <summary>
''' Login contract towards a host; StatusMessage comes from IRequestHandler.
''' </summary>
Public Interface IHostLogin
    Inherits IRequestHandler

#Region "LoginResult"

    ''' <summary>
    ''' User logins differ by target: IP address, hostname with an isRemote flag, or an existing
    ''' socket.
    ''' </summary>
    Function TryLogin(ip As IPAddress,
                      username As String,
                      password As SecureString,
                      Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

    ''' <summary>
    ''' Same IP target as the SecureString overload above, but the password arrives as a plain
    ''' String; both forms return the same clsHostLoginResultArgs, so handling the result does not
    ''' depend on which overload was called.
    ''' </summary>
    Function TryLogin(ip As IPAddress,
                      username As String,
                      password As String,
                      Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

    ''' <summary>
    ''' Only the hostname overloads take isRemote; the IP and socket overloads take no such flag.
    ''' </summary>
    Function TryLogin(hostname As String,
                      isRemote As Boolean,
                      username As String,
                      password As SecureString,
                      Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

    ''' <summary>
    ''' Plain-String counterpart of the hostname overload above; hostname and username are both
    ''' String, so a positional call that swaps them still compiles.
    ''' </summary>
    Function TryLogin(hostname As String,
                      isRemote As Boolean,
                      username As String,
                      password As String,
                      Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

    ''' <summary>
    ''' Socket target: the caller passes an IWebsocket it already holds instead of an address, so
    ''' the overload takes no hostname and no isRemote.
    ''' </summary>
    Function TryLogin(socket As IWebsocket,
                      username As String,
                      password As SecureString,
                      Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

    ''' <summary>
    ''' Plain-String password variant of the socket login; options is optional in every TryLogin
    ''' overload, so leaving it out passes Nothing.
    ''' </summary>
    Function TryLogin(socket As IWebsocket,
                      username As String,
                      password As String,
                      Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

    ''' <summary>
    ''' Service logins use serviceName and securityKey under authMethod instead of user credentials,
    ''' by hostname or socket.
    ''' </summary>
    Function TryServiceLogin(hostname As String,
                             isRemote As Boolean,
                             serviceName As String,
                             securityKey As String,
                             authMethod As HostAuthenticationType,
                             Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

    ''' <summary>
    ''' Socket variant of the service login; serviceName and securityKey are both String, so their
    ''' order matters and a swapped call still compiles. No SecureString form of securityKey is
    ''' declared.
    ''' </summary>
    Function TryServiceLogin(socket As IWebsocket,
                             serviceName As String,
                             securityKey As String,
                             authMethod As HostAuthenticationType,
                             Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs

#End Region

#Region "Login Async"

    ''' <summary>
    ''' The profile overloads exist only in async form.
    ''' </summary>
    Function TryLoginAsync(profile As clsUserProfile,
                           password As String,
                           Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

    ''' <summary>
    ''' SecureString counterpart of the profile overload; besides the profile, the signature takes
    ''' no hostname, isRemote or username.
    ''' </summary>
    Function TryLoginAsync(profile As clsUserProfile,
                           password As SecureString,
                           Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

    ''' <summary>
    ''' Async hostname login with a SecureString; it returns Task(Of clsHostLoginResultArgs), so the
    ''' caller awaits the same result type that the synchronous overload returns directly. No async
    ''' IP or user-socket login is declared.
    ''' </summary>
    Function TryLoginAsync(hostname As String,
                           isRemote As Boolean,
                           username As String,
                           password As SecureString,
                           Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

    ''' <summary>
    ''' Plain-String async hostname login, paired with the SecureString form above in the same way
    ''' as in the synchronous region.
    ''' </summary>
    Function TryLoginAsync(hostname As String,
                           isRemote As Boolean,
                           username As String,
                           password As String,
                           Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

    ''' <summary>
    ''' Async service login by hostname; its parameters are in the same order as the synchronous
    ''' overload, so converting a call only needs the Async name and an Await.
    ''' </summary>
    Function TryServiceLoginAsync(hostname As String,
                                  isRemote As Boolean,
                                  serviceName As String,
                                  securityKey As String,
                                  authMethod As HostAuthenticationType,
                                  Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

    ''' <summary>
    ''' Async service login over an existing socket, so both service-login targets exist in
    ''' synchronous and async form, which the user logins by IP or socket do not.
    ''' </summary>
    Function TryServiceLoginAsync(socket As IWebsocket,
                                  serviceName As String,
                                  securityKey As String,
                                  authMethod As HostAuthenticationType,
                                  Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs)

#End Region

End Interface
