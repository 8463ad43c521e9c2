''' <summary>
''' Payload of a module command request (modulecommandrequest): the command for the given modules
''' (BroadcastReceiver: every module) with its argument values. The host passes it on to each
''' receiver unchanged as a modulecommand.
''' </summary>
Public Class ModuleCommandRequestForHost

    ''' <summary>
    ''' The receiver that stands for every module logged in on the host.
    ''' </summary>
    Public Shared ReadOnly BroadcastReceiver As New Guid("deadbabe-deaf-face-cafe-beefedfacade")

    Public Property Command As String = String.Empty
    Public Property Receiver As New List(Of Guid)
    Public Property Arguments As New List(Of HostModuleInteractionArgumentValue)

End Class
