' Start of a relative time span, today or now, with German descriptions.
Imports System.ComponentModel

Public Enum RelativeStartingTime
    <Description("Heute")> Today = 0
    <Description("Jetzt")> Now = 1

End Enum
