''' <summary>
''' Payload of a module data request (moduledatarequest): the request for one module with its
''' argument values. The host passes it on to that module unchanged as a hostclientrequest.
''' </summary>
Public Class ModuleDataRequestForHost

    Public Property Request As String = String.Empty
    Public Property Receiver As Guid
    Public Property Arguments As New List(Of HostModuleInteractionArgumentValue)

End Class
