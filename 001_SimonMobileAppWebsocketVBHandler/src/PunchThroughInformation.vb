' Pairs the active punch-through clients with a one-slot semaphore that callers can use to
' serialize access.
Imports System.Threading
Imports WebSockets.Server.Shared

Public Class PunchThroughInformation
    Public Sub New()
    End Sub

    Public Property Clients As ObjectModel.ObservableCollection(Of clsActivePunchThrough) = New ObjectModel.ObservableCollection(Of clsActivePunchThrough)
    Public Property Semaphore As New SemaphoreSlim(1, 1)

End Class
