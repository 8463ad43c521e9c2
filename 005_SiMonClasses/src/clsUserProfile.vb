Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A stored login of a client: which user logs in to which host (directly or through the router).
''' The hashes identify the profile in the credential store.
''' </summary>
Public Class clsUserProfile
    Public Property LoginName As String
    ''' <summary>Host name or address.</summary>
    Public Property HostIdentifier As String
    Public Property ProfileType As UserProfileType
    Public Property DisplayName As String
    Public Property Group As String
    Public Property Port As Integer
    Public Property ForceRouterConnection As Boolean
    Public Property UseQuickSave As Boolean

    Public Shared Function CreateUser(loginName As String, hostIdentifier As String, isOnline As Boolean, displayName As String, group As String,
                                      useQuickSave As Boolean, port As Integer, forceRouterConnection As Boolean) As clsUserProfile
        Return New clsUserProfile With {.LoginName = loginName, .HostIdentifier = hostIdentifier,
            .ProfileType = If(isOnline, UserProfileType.Online, UserProfileType.Lokal), .DisplayName = displayName, .Group = group,
            .UseQuickSave = useQuickSave, .Port = port, .ForceRouterConnection = forceRouterConnection}
    End Function

    ''' <summary>Key of older stores: login and host.</summary>
    Public Function GetSimpleHash() As String
        Return Hash($"{LoginName}@{HostIdentifier}")
    End Function

    ''' <summary>Key from login, host, port and profile type.</summary>
    Public Function GetAdvancedHash() As String
        Return Hash($"{LoginName}@{HostIdentifier}:{Port}|{ProfileType}")
    End Function

    Private Shared Function Hash(text As String) As String
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(text)))
    End Function
End Class

''' <summary>Data stored with a user profile on a client.</summary>
Public Class clsUserProfileBag
End Class

''' <summary>The stored profiles and bags of a client and the selected profile.</summary>
Public Class clsUserProfileContainer
    Public Property Profiles As List(Of clsUserProfile)
    Public Property Bags As List(Of clsUserProfileBag)
    Public Property SelectedProfile As clsUserProfile

    Public Sub New(profiles As List(Of clsUserProfile), bags As List(Of clsUserProfileBag), selectedProfile As clsUserProfile)
        Me.Profiles = If(profiles, New List(Of clsUserProfile))
        Me.Bags = If(bags, New List(Of clsUserProfileBag))
        Me.SelectedProfile = selectedProfile
    End Sub
End Class
