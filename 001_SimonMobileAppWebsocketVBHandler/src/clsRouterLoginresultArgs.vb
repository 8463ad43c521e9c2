Imports WebSockets
Imports WebSockets.Common

''' <summary>
''' Is used for result for LoginToRouter
''' </summary>
Public Class clsRouterLoginResultArgs
    ''' <summary>
    ''' gets whether the login was successful
    ''' </summary>
    Public ReadOnly Property WasSuccessful As Boolean

    ''' <summary>
    ''' gets the result socket into the 'operating' channel
    ''' </summary>
    Public ReadOnly Property ResultingSocket As IWebsocket

    ''' <summary>
    ''' creates the result to return after trylogin to router
    ''' </summary>
    ''' <param name="wasSuccessful"></param>
    ''' <param name="resultingSocket"></param>
    Sub New(wasSuccessful As Boolean, Optional resultingSocket As IWebsocket = Nothing)
        Me.WasSuccessful = wasSuccessful
        Me.ResultingSocket = resultingSocket
        ' A success must carry a socket; a failure may still carry one. The properties are set
        ' before the check, but a throw means the object is never returned.
        If wasSuccessful AndAlso resultingSocket Is Nothing Then
            Throw New ArgumentNullException("resultingSocket")
        End If
    End Sub
End Class
