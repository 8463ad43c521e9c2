''' <summary>
''' Stands in for a host login without contacting any host: every TryLogin, TryLoginAsync,
''' TryServiceLogin and TryServiceLoginAsync overload ignores its arguments and returns the result
''' built by FakeResult. The synchronous overloads return it directly. The asynchronous ones get it
''' through FakeResultAsync, wrapped in a task that has already completed. Because no argument is
''' read, passwords and security keys, whether String or SecureString, are neither checked nor
''' converted, and no socket, host name or address is touched.
''' </summary>
Public Class clsFakeHostLogin
    Implements IHostLogin

    ''' <summary>
    ''' A new result object is built on each call, with Cancelled and Unknown passed as its two
    ''' reasons, so every overload reports the same reasons and no two calls share one instance.
    ''' </summary>
    Private Function FakeResult() As clsHostLoginResultArgs
        Return New clsHostLoginResultArgs(UnsuccessfulHostRequestReason.Cancelled, UnsuccessfulHostRequestReason.Unknown)
    End Function


    Public Event StatusMessage(sender As Object, message As String) Implements IRequestHandler.StatusMessage

    ''' <summary>
    ''' Profile-based overloads give the same result as the rest; the profile is never read, so
    ''' Nothing causes no error.
    ''' </summary>
    Public Function TryLoginAsync(profile As SiMon_Classes.clsUserProfile,
                                  password As String,
                                  Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        Return FakeResultAsync()
    End Function

    Public Function TryLoginAsync(profile As SiMon_Classes.clsUserProfile,
                                  password As Security.SecureString,
                                  Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        Return FakeResultAsync()
    End Function

    ''' <summary>
    ''' Host-name overloads also ignore isRemote and options, so no connection is attempted whatever
    ''' values are given.
    ''' </summary>
    Public Function TryLoginAsync(hostname As String,
                                       isRemote As Boolean,
                                       username As String,
                                       password As Security.SecureString,
                                       Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        Return FakeResultAsync()
    End Function

    Public Function TryLoginAsync(hostname As String,
                                       isRemote As Boolean,
                                       username As String,
                                       password As String,
                                       Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryLoginAsync
        Return FakeResultAsync()
    End Function

    ''' <summary>
    ''' Synchronous overloads return FakeResult straight away and never block.
    ''' </summary>
    Public Function TryLogin(hostname As String,
                                  isRemote As Boolean,
                                  username As String,
                                  password As Security.SecureString,
                                  Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        Return FakeResult()
    End Function

    Public Function TryLogin(hostname As String,
                                  isRemote As Boolean,
                                  username As String,
                                  password As String,
                                  Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        Return FakeResult()
    End Function

    ''' <summary>
    ''' The socket is not used, so no handler is attached to it and nothing is sent over it.
    ''' </summary>
    Public Function TryLogin(socket As IWebsocket,
                             username As String,
                             password As Security.SecureString,
                             Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        Return FakeResult()
    End Function

    Public Function TryLogin(socket As IWebsocket,
                             username As String,
                             password As String,
                             Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        Return FakeResult()
    End Function

    ''' <summary>
    ''' IP-address overloads behave the same way, and a Nothing address causes no error.
    ''' </summary>
    Public Function TryLogin(ip As Net.IPAddress, username As String, password As Security.SecureString, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        Return FakeResult()
    End Function

    Public Function TryLogin(ip As Net.IPAddress, username As String, password As String, Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryLogin
        Return FakeResult()
    End Function

    ''' <summary>
    ''' Service logins also ignore authMethod, so each HostAuthenticationType yields the same
    ''' result.
    ''' </summary>
    Public Function TryServiceLoginAsync(hostname As String,
                                              isRemote As Boolean,
                                              serviceName As String,
                                              securityKey As String,
                                              authMethod As SiMon_Classes.HostAuthenticationType,
                                              Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryServiceLoginAsync

        Return FakeResultAsync()
    End Function

    Public Function TryServiceLoginAsync(socket As IWebsocket,
                                              serviceName As String,
                                              securityKey As String,
                                              authMethod As SiMon_Classes.HostAuthenticationType,
                                              Optional options As clsHostLoginOptions = Nothing) As Task(Of clsHostLoginResultArgs) Implements IHostLogin.TryServiceLoginAsync
        Return FakeResultAsync()
    End Function

    Public Function TryServiceLogin(hostname As String,
                                         isRemote As Boolean,
                                         serviceName As String,
                                         securityKey As String,
                                         authMethod As SiMon_Classes.HostAuthenticationType,
                                         Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryServiceLogin
        Return FakeResult()
    End Function

    Public Function TryServiceLogin(socket As IWebsocket,
                                         serviceName As String,
                                         securityKey As String,
                                         authMethod As SiMon_Classes.HostAuthenticationType,
                                         Optional options As clsHostLoginOptions = Nothing) As clsHostLoginResultArgs Implements IHostLogin.TryServiceLogin
        Return FakeResult()
    End Function

    ''' <summary>
    ''' Awaiting Task.CompletedTask finishes at once, so the method runs through to its Return
    ''' synchronously and hands back an already completed task; awaiting callers continue without
    ''' waiting.
    ''' </summary>
    Private Async Function FakeResultAsync() As Task(Of clsHostLoginResultArgs)
        Await Task.CompletedTask
        Return FakeResult()
    End Function
End Class
