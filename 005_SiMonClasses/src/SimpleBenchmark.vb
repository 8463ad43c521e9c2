''' <summary>
''' Implementiert <see cref="IDisposable"/> und kann 
''' an die <c>using</c> Anweisung gehangen werden.
''' Ermöglicht einen simplen, schnellen Benchmark
''' </summary>
Public Class SimpleBenchmark
    Implements IDisposable

    ''' <summary>
    ''' Timing begins in the constructor and ends in Dispose, so a Using block measures exactly its
    ''' body.
    ''' </summary>
    Private ReadOnly myStopWatch As New Stopwatch

    Private ReadOnly benchmarkName As String
    Private ReadOnly actionWhenStarted As Action(Of String)
    Private ReadOnly actionWhenFinished As Action(Of String, Long)

    ''' <summary>
    ''' Beginnt sofort den Benchmark
    ''' </summary>
    ''' <param name="name">Name des Benchmarks</param>
    ''' <param name="inputActionWhenStarted">Aktion die ausgeführt wird, wenn Benchmark gestartet wird</param>
    ''' <param name="inputActionWhenFinished">Aktion die ausgeführt wird, wenn Benchmark beendet wird</param>
    ''' <param name="generateBaseOutputsWhenNothing">Wenn keine Aktionen übergeben werden, werden mit <see cref="Console.WriteLine(String)"/> basic Infos geloggt</param>
    Sub New(name As String,
            Optional inputActionWhenStarted As Action(Of String) = Nothing,
            Optional inputActionWhenFinished As Action(Of String, Long) = Nothing,
            Optional generateBaseOutputsWhenNothing As Boolean = False)
        benchmarkName = name

        actionWhenStarted = inputActionWhenStarted
        actionWhenFinished = inputActionWhenFinished

        'Wenn auch keine neuen Actions übergeben wurden UND auch explizit gewünscht ist,
        'dass Basic Meldungen geloggt werden => Jetzt Basic Actions holen
        If generateBaseOutputsWhenNothing Then
            ' Only missing actions are filled in; an action passed by the caller is always kept,
            ' even with the flag set.
            If actionWhenStarted Is Nothing Then
                actionWhenStarted = Sub(input)
                                        Console.WriteLine($"Starting {input}")
                                    End Sub
            End If
            If actionWhenFinished Is Nothing Then
                actionWhenFinished = Sub(input, elapsed)
                                         Console.WriteLine($"{input} elapsed after {elapsed}ms")
                                     End Sub
            End If
        End If

        ' The start action runs before the stopwatch starts, so its own duration is not included
        ' in the result.
        actionWhenStarted?.Invoke(benchmarkName)

        myStopWatch.Start()
    End Sub

    ''' <summary>
    ''' With disposing False nothing is stopped or reported.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If (disposing) Then
            'StopWatch anhalten, Zeit abrufen, Action aufrufen
            myStopWatch.Stop()

            ' Reports whole milliseconds, so anything under one millisecond shows as 0.
            actionWhenFinished?.Invoke(benchmarkName,
                                       myStopWatch.ElapsedMilliseconds)
        End If
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
