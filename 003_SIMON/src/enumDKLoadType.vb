''' <summary>
''' Chooses a load mode: full load, lookup by SName, or lookup by ID.
''' </summary>
Public Enum enumDKLoadType
    FullLoad
    LoadBySName
    LoadByID
End Enum
