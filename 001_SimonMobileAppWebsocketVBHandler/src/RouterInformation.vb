' Holds router connection settings and the clients registered through the router.
' AllowedRouterNetworks is rebuilt on each read by splitting AllowedRouterNetworkSetting on "|"
' and dropping empty entries, so "a||b|" yields a and b.
Imports WebSockets.Server.Shared

Public Class RouterInformation
    Public Sub New()
        ' Starting empty means the split in AllowedRouterNetworks does not read Nothing.
        AllowedRouterNetworkSetting = String.Empty
    End Sub

    Public Property RouterIsActive As Boolean
    'for generating the https links and the security setting
    Public Property ConnectionIsSecure As Boolean
    Public Property LastReceivedViewerPing As Double
    Public Property Client As clsWSClientHostRouter
    Public Property AllowedCrossNetworks As String
    Public Property [TargetNetwork] As String
    Public Property [TargetRouter] As String
    Public Property IP As String
    Public Property Port As String
    Public Property Channel As String
    ReadOnly Property AllowedRouterNetworks As List(Of String)
        Get
            ' A new list is built each time, so editing the returned list does not change the
            ' setting.
            Return New List(Of String)(AllowedRouterNetworkSetting.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries))
        End Get
    End Property
    Public Property AllowedRouterNetworkSetting As String

    Public ReadOnly Property Clients As New WebsocketClientCollection
End Class
