''' <summary>
''' Data object describing a router's state, target, endpoint and clients. Both ping numbers are
''' offsets from DateTime.MinValue but in different units: LastReceivedViewerPing counts minutes, so
''' 90 becomes MinValue plus 1 h 30 min, while LastReceivedHostPingAnswer counts seconds, so 90
''' becomes MinValue plus 1 min 30 s. Both client lists start empty rather than Nothing.
''' </summary>
Public Class RouterInformationDto
    Public Property RouterIsActive As Boolean
    Public Property ConnectionIsSecure As Boolean
    Public Property LastReceivedViewerPing As Double
    Public ReadOnly Property LastReceivedViewerPingDate As DateTime
        Get
            Return DateTime.MinValue.Add(TimeSpan.FromMinutes(LastReceivedViewerPing))
        End Get
    End Property
    Public Property LastReceivedHostPingAnswer As Double
    Public ReadOnly Property LastReceivedHostPingAnswerDate As DateTime
        Get
            Return DateTime.MinValue.Add(TimeSpan.FromSeconds(LastReceivedHostPingAnswer))
        End Get
    End Property
    Public Property AllowedCrossNetworks As String
    Public Property TargetNetwork As String
    Public Property TargetRouter As String
    Public Property IP As String
    Public Property Port As String
    Public Property Channel As String
    Public Property AllowedRouterNetworks As New List(Of String)
    Public Property Client As RouterClientInfoDto
    Public Property RegisteredClients As New List(Of WebsocketClientInfoDto)

End Class
