' Says whether a user profile is local or online, with German descriptions.
Imports System.ComponentModel

Public Enum UserProfileType
    <Description("Lokal")> Lokal
    <Description("Online")> Online
End Enum
