''' <summary>
''' Source to import from: a file or a resource.
''' </summary>
Public Enum ImportMode
    File
    Resource
End Enum
