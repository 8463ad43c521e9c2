' Contract for a cancellable router connection attempt with an optional timeout that returns a
' login result.
Imports System.Threading

Public Interface IRouterLogin
    Function TryConnect(Optional token As CancellationToken = Nothing, Optional timeoutInterval As Integer = Integer.MinValue) As Task(Of clsRouterLoginResultArgs)
End Interface
