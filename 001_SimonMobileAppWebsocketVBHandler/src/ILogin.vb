' Contract for user login against a host, inheriting the StatusMessage event from IRequestHandler.
' Every overload waits for a clsHostLoginResultArgs. The overloads differ in three ways: whether a
' socket is passed, whether the password is a plain string or a SecureString, and whether the wait
' blocks or returns a task.
Imports System.Security
Imports WebSockets.Common

Public Interface ILogin
    Inherits IRequestHandler

    ''' <summary>
    ''' The overloads without a socket argument leave the choice of connection to the
    ''' implementation. The SecureString form lets callers avoid holding the password as a plain
    ''' string.
    ''' </summary>
    Function SendAndWaitForLoginRequest(username As String,
                                        password As String) As clsHostLoginResultArgs
    Function SendAndWaitForLoginRequest(username As String,
                                        password As SecureString) As clsHostLoginResultArgs


    Function SendAndWaitForLoginRequest(socket As IWebsocket,
                                        username As String,
                                        password As String) As clsHostLoginResultArgs
    Function SendAndWaitForLoginRequest(socket As IWebsocket,
                                        username As String,
                                        password As SecureString) As clsHostLoginResultArgs


    ''' <summary>
    ''' These task-based overloads mirror the four blocking ones one for one.
    ''' </summary>
    Function SendAndWaitForLoginRequestAsync(username As String,
                                             password As String) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(username As String,
                                             password As SecureString) As Task(Of clsHostLoginResultArgs)

    Function SendAndWaitForLoginRequestAsync(socket As IWebsocket,
                                             username As String,
                                             password As String) As Task(Of clsHostLoginResultArgs)
    Function SendAndWaitForLoginRequestAsync(socket As IWebsocket,
                                             username As String,
                                             password As SecureString) As Task(Of clsHostLoginResultArgs)

End Interface
