' Holds a shared Dataflow BufferBlock queue of DbDkWriteArgs, its cancellation source, and a
' Reset.
Imports System.Threading
Imports System.Threading.Tasks.Dataflow

Public Interface IDBStackCache
    Property DBStack As BufferBlock(Of DbDkWriteArgs)
    Property DBStackCancellationTokenSource As CancellationTokenSource

    Sub Reset()

End Interface
