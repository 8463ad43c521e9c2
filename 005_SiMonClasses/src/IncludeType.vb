''' <summary>
''' Distinguishes a regular include from a button include.
''' </summary>
Public Enum IncludeType
    RegularInclude
    ButtonInclude

End Enum
