Imports WebSockets
Imports WebSockets.Common

''' <summary>
''' Result of a host login. A failure carries the reasons; a success carries the socket plus either
''' StartupSchema and UserXamlTag for a user or ServiceID for a service.
''' </summary>
Public Class clsHostLoginResultArgs
    ''' <summary>
    ''' gets whether the login was successful
    ''' </summary>
    Public ReadOnly Property WasSuccessful As Boolean

    ''' <summary>
    ''' gets the result socket into the opened channel
    ''' </summary>
    Public ReadOnly Property ResultingSocket As IWebsocket

    ''' <summary>
    ''' gets the reason why request wasn't successful
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property UnsuccessfulReason As UnsuccessfulHostRequestReason


    ''' <summary>
    ''' gets the detailed reason why request wasn't successful
    ''' </summary>
    ''' <returns>Higher values override more general basic more excluding reasons like UnsuccessfulReason wich can be only one fix reason at Time,
    ''' whereas DetailReasons can have multiple states at once</returns>
    Public ReadOnly Property UnsuccessfulDetailReason As UnsuccessfulHostRequestReason


    ''' <summary>
    ''' gets the startupschema of host
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property StartupSchema As String = String.Empty

    ''' <summary>
    ''' gets the userxamltag for the host
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property UserXamlTag As String = String.Empty

    ''' <summary>
    ''' gets the serviceID if this result if for a service connector
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ServiceID As String = String.Empty

    ''' <summary>
    ''' creates a non successfull login result 
    ''' </summary>
    ''' <param name="unsuccessfulReason"></param>
    ''' <param name="unsuccessfulDetailReason"></param>
    Sub New(unsuccessfulReason As UnsuccessfulHostRequestReason, Optional unsuccessfulDetailReason As UnsuccessfulHostRequestReason = UnsuccessfulHostRequestReason.Unknown)
        Me.WasSuccessful = False
        Me.UnsuccessfulReason = unsuccessfulReason
        ' The detail reason is Unknown when not given.
        Me.UnsuccessfulDetailReason = unsuccessfulDetailReason
    End Sub

    ''' <summary>
    ''' creates a successful login result 
    ''' </summary>
    ''' <param name="socket"></param>
    ''' <param name="startupschema"></param>
    ''' <param name="userxamltag"></param>
    Sub New(socket As IWebsocket, startupschema As string, userxamltag As String)
        Me.WasSuccessful = True
        Me.ResultingSocket = socket
        ' Passing Nothing replaces the String.Empty default, and IsSuccessful then returns False
        ' even though WasSuccessful is True.
        Me.StartupSchema = startupschema
        Me.UserXamlTag = userxamltag
    End Sub

    ''' <summary>
    ''' creates a successful service login result 
    ''' </summary>
    ''' <param name="socket"></param>
    ''' <param name="serviceID"></param>
    Sub New(socket As IWebsocket,serviceID As String)
        Me.WasSuccessful = True
        Me.ResultingSocket = socket
        ' StartupSchema and UserXamlTag keep String.Empty here, so a service result still passes
        ' IsSuccessful.
        Me.ServiceID = serviceID
    End Sub


    ''' <summary>
    ''' create a result for a userconnector
    ''' </summary>
    ''' <param name="socket"></param>
    ''' <param name="startupschema"></param>
    ''' <param name="userxamltag"></param>
    ''' <returns></returns>
    Public Shared Function UserLoginSuccess(socket As IWebsocket, startupschema As string, userxamltag As string) As clsHostLoginResultArgs
        ' Same as calling the user constructor; a named factory keeps it apart from the service
        ' overload.
        UserLoginSuccess = New clsHostLoginResultArgs(socket, startupschema, userxamltag)
    End Function

    ''' <summary>
    ''' create a result for a serviceconnector
    ''' </summary>
    ''' <param name="socket"></param>
    ''' <param name="serviceID"></param>
    ''' <returns></returns>
    Public Shared Function ServiceLoginSuccess(socket As IWebsocket, serviceID As string) As clsHostLoginResultArgs
        ServiceLoginSuccess = New clsHostLoginResultArgs(socket, serviceID)
    End Function


    ''' <summary>
    ''' Is used to check a result and not be forced to check against multiple parameters
    ''' </summary>
    ''' <returns></returns>
    Public Function IsSuccessful() As Boolean
        If  Not WasSuccessful Then
            Return False
        End If

        ' Empty strings pass; only Nothing fails. Nothing can only come from a user result built
        ' with Nothing arguments.
        If StartupSchema Is Nothing Then
            Return False
        End If

        If UserXamlTag Is Nothing Then
            Return False
        End If

        Return True
    End Function

End Class
