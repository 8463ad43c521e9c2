' Supported languages; each Description attribute carries the lowercase language name.
Imports System.ComponentModel

Public Enum LocalisationType
    <Description("english")> English
    <Description("german")> German
End Enum
