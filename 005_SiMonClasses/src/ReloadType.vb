''' <summary>
''' Marks whether a reload is starting or has finished.
''' </summary>
Public Enum ReloadType
    Start
    Finish
End Enum
