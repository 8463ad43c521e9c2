' Choices on the stored-logins action sheet; each Description holds the option's key, and for
' ProfileAddManually that key reads ProfileCreateManually.
Imports System.ComponentModel

Public Enum StoredLoginsActionSheetOptions
    <Description("None")> None
    <Description("Cancel")> Cancel
    <Description("ProfileAddFromFile")> ProfileAddFromFile
    <Description("ProfileCreateManually")> ProfileAddManually
    <Description("GroupAddManually")> GroupAddManually
    <Description("ChangeStartupProfile")> ChangeStartupProfile
    <Description("AddNewPushSubscription")> AddNewPushSubscription
    <Description("OpenPushHandlingOverview")> OpenPushHandlingOverview

End Enum
