Imports System.Threading.Tasks.Dataflow
''' <summary>
''' Holds the ordered write queue. The block is bound to the token source it was created with.
''' </summary>
Public Class DBStackCache
    Implements IDBStackCache

    ''' <summary>
    ''' enthält alle Datenkonfigs, die in die Datenbank geschrieben werden sollen 
    ''' wird Stack nicht gefunden auch von alarmhandler2 nachladen bzw anlegen
    ''' </summary>
    ''' <returns></returns>
    Public Property DBStack As BufferBlock(Of DbDkWriteArgs) Implements IDBStackCache.DBStack
    Public Property DBStackCancellationTokenSource As New Threading.CancellationTokenSource Implements IDBStackCache.DBStackCancellationTokenSource

    Public Sub New()
        DBStack = New BufferBlock(Of DbDkWriteArgs)(New DataflowBlockOptions With {.EnsureOrdered = True, .CancellationToken = DBStackCancellationTokenSource.Token})
    End Sub
    ''' <summary>
    ''' The old token is cancelled first, so its block completes, and then a fresh block on a
    ''' new token replaces it. Queued values are not carried over, and anyone holding the old
    ''' reference keeps the cancelled block.
    ''' </summary>
    Public Sub Reset() Implements IDBStackCache.Reset
        DBStackCancellationTokenSource?.Cancel()
        DBStackCancellationTokenSource = New Threading.CancellationTokenSource
        DBStack = New BufferBlock(Of DbDkWriteArgs)(New DataflowBlockOptions With {.EnsureOrdered = True, .CancellationToken = DBStackCancellationTokenSource.Token})
    End Sub
End Class
