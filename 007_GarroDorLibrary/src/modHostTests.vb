''' <summary>
''' Writes one trace line announcing the logging test messages.
''' </summary>
Public Module modHostTests
    Public Sub TestHostLoggingLibraries()
        Trace.WriteLine("Will send some logging messages")
    End Sub
End Module
