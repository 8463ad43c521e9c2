Imports System.Collections.Concurrent
Imports OxyPlot

''' <summary>
''' Points arrive in a ConcurrentQueue so that several threads can enqueue. MinDate/MaxDate are held
''' as Double, not as DateTime.
''' </summary>
Public Class DiagramWorkerResult
    Public Property ValueQueue As ConcurrentQueue(Of DataPoint)
    Public Property MinDate As Double
    Public Property MaxDate As Double

End Class

''' <summary>
''' EventArgs, in which information about busy status and busy message play their role
''' </summary>
Public Class BusyEventArgs
    Inherits EventArgs

    Public ReadOnly Property IsBusy As Boolean
    Public ReadOnly Property BusyMessage As String

    Public Sub New(isBusy As Boolean, Optional busyMessage As String = "")
        Me.IsBusy = isBusy
        ' BusyMessage is empty rather than Nothing unless Nothing is passed explicitly.
        Me.BusyMessage = busyMessage
    End Sub
End Class
