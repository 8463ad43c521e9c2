''' <summary>
''' Minimal logging contract with info, error and debug entries.
''' </summary>
Public Interface ILogger
    Sub LogInfo(message As String)
    Sub LogError(exception As Exception)
    Sub LogDebug(message As String)
End Interface

''' <summary>
''' Adds warning, success and trace entries, plus error overloads that take a message with or
''' without an exception.
''' </summary>
Public Interface IExtendedLogger
    Inherits ILogger

    Overloads Sub LogError(message As String, exception As Exception)
    Overloads Sub LogError(message As String)
    Sub LogWarning(message As String)
    Sub LogSuccess(message As String)
    Sub LogTrace(message As String)

End Interface
