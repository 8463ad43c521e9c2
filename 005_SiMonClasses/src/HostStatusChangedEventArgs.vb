''' <summary>
''' This represents the event args of Host Custom Status Changed event
''' </summary>
Public Class HostStatusChangedEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' Both statuses are fixed here, since the properties have no setters.
  ''' </summary>
  Public Sub New(ByVal oldStatus As HostInstanceStatus, ByVal newStatus As HostInstanceStatus)
    _OldStatus = oldStatus
    _NewStatus = newStatus
  End Sub

  Public ReadOnly Property OldStatus As HostInstanceStatus

  Public ReadOnly Property NewStatus As HostInstanceStatus

End Class
