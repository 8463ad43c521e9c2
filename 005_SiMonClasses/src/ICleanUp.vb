''' <summary>
''' Contract for types that expose a single parameterless CleanUp routine.
''' </summary>
Public Interface ICleanUp
    Sub CleanUp()
End Interface
