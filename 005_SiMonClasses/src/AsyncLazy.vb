' Awaiting an instance starts the factory on the thread pool the first time only, through Lazy,
' and every later await shares that same task and result.
Imports System.Runtime.CompilerServices


Public Class AsyncLazy(Of T)
  Private ReadOnly _Instance As Lazy(Of Task(Of T))

  Public Sub New(factory As Func(Of T))
    _Instance = New Lazy(Of Task(Of T))(Function() Task.Run(factory))
  End Sub

  Public Sub New(factory As Func(Of Task(Of T)))
    _Instance = New Lazy(Of Task(Of T))(Function() Task.Run(factory))
  End Sub

  Public Function GetAwaiter() As TaskAwaiter(Of T)
    Return _Instance.Value.GetAwaiter()
  End Function
End Class
