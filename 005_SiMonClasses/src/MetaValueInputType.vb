''' <summary>
''' Says whether a metadata input comes from a data configuration or a fixed value.
''' </summary>
Public Enum MetaValueInputType
    DataKonfig
    FixValue

End Enum
