''' <summary>
''' Categories for progress reports: informational text, errors or a JSON result.
''' </summary>
Public Enum ProgressType
    Info
    [Error]
    JsonResult
End Enum
