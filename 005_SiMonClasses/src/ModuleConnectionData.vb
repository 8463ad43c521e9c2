Public Class ModuleConnectionData

  ''' <summary>
  ''' Represents the module name as it was submitted
  ''' </summary>
  Public Property ModuleName As String = String.Empty

  ''' <summary>
  ''' The GUID of the module to identify it later in communication
  ''' </summary>
  ''' <remarks>Do not rely on submitted guids, they might not be unique!</remarks>
  Public Property ModuleGuid As Guid

  ''' <summary>
  ''' Represents the instant, when the module first added log information to this host
  ''' </summary>
  Public Property TimestampAdded As Date

  ''' <summary>
  ''' represents the instant, when the module communication is set to running
  ''' </summary>
  ''' <remarks>Whenever this instance is resumed, this value is reset</remarks>
  Public Property TimestampRunning As Date

  ''' <summary>
  ''' Unlike TimestampAdded, this is not described as fixed at first contact.
  ''' </summary>
  Public Property TimestampLastSignal As Date

  Public Property AllowPushLogs As Boolean = True

  ''' <summary>
  ''' Both lists are created with the instance. Their contents can change, but they cannot be
  ''' replaced or set to Nothing.
  ''' </summary>
  Public ReadOnly Property Commands As New List(Of HostModuleCommand)
  Public ReadOnly Property Requests As New List(Of HostModuleRequest)

End Class
