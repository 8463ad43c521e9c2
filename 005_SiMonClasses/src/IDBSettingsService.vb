''' <summary>
''' Reads database settings from the default location or a given path into output, returning whether
''' it succeeded.
''' </summary>
Public Interface IDBSettingsService
    Function ReadDefaultSettings(ByRef output As clsIniOutput) As Boolean
    Function ReadSettings(path As String, ByRef output As clsIniOutput) As Boolean
End Interface
