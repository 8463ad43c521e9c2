' Holds what is recorded about one authenticated connection and offers three factories, one per
' login kind, each stamping the creation time in UTC. The factories differ only in the flags they
' set: UserLogin sets WasUserLogin, ModuleLogin sets WasModuleLogin, and HostLogin sets both
' WasUserLogin and IsHost, so a host login is told apart from a user login only through IsHost.
Imports WebSockets.Common

Public Class AuthenticationInformation

#Region "Public Constructors"

    Public Sub New()
        ' Name starts as an empty string rather than Nothing, so code reading it on a
        ' default-constructed instance gets a usable string.
        Name = String.Empty
    End Sub

#End Region 'Public Constructors

#Region "Public Properties"

    ''' <summary>
    ''' Every factory sets this from Date.UtcNow, so it holds UTC, not local time.
    ''' </summary>
    Public Property AuthenticationTime As Date
    Public Property ClientId As String
    Public Property Connection As WebSocketBase
    Public Property IsHost As Boolean
    Public Property IsRouter As Boolean
    Public Property Name As String
    Public Property WasModuleLogin As Boolean
    Public Property WasUserLogin As Boolean

#End Region 'Public Properties

#Region "Public Methods"

    Public Shared Function HostLogin(clientId As String, connection As WebSocketBase, isRouter As Boolean, hostname As String) As AuthenticationInformation
        Dim authentication As New AuthenticationInformation With {
            .AuthenticationTime = Date.UtcNow,
            .ClientId = clientId,
            .Connection = connection,
            .IsRouter = isRouter,
            .WasUserLogin = True,
            .Name = hostname,
            .IsHost = True
        }

        Return authentication
    End Function

    Public Shared Function ModuleLogin(clientId As String, connection As WebSocketBase, isRouter As Boolean, moduleName As String) As AuthenticationInformation
        Dim authentication As New AuthenticationInformation With {
            .AuthenticationTime = Date.UtcNow,
            .ClientId = clientId,
            .Connection = connection,
            .IsRouter = isRouter,
            .WasModuleLogin = True,
            .Name = moduleName
        }

        Return authentication
    End Function

    Public Shared Function UserLogin(clientId As String, connection As WebSocketBase, isRouter As Boolean, username As String) As AuthenticationInformation
        Dim authentication As New AuthenticationInformation With {
            .AuthenticationTime = Date.UtcNow,
            .ClientId = clientId,
            .Connection = connection,
            .IsRouter = isRouter,
            .WasUserLogin = True,
            .Name = username
        }

        Return authentication
    End Function

#End Region 'Public Methods

End Class
