' Converts router state into transfer objects through extension methods. The RouterInformation
' overload copies the scalar settings, converts the host-to-router client through the second
' overload, then appends one DTO for each registered client from a list taken with GetAll. The
' second overload always marks its entry as a router client that is not a host, with a fixed
' description.
Imports SiMon_Classes

Public Module RouterInformationDtoMapper
    <Runtime.CompilerServices.Extension>
    Function ToDto(info As RouterInformation) As RouterInformationDto
        Dim dto As New RouterInformationDto With {
            .AllowedCrossNetworks = info.AllowedCrossNetworks,
            .AllowedRouterNetworks = info.AllowedRouterNetworks,
            .Channel = info.Channel,
            .Client = info.Client.ToDto,
            .IP = info.IP,
            .LastReceivedViewerPing = info.LastReceivedViewerPing,
            .Port = info.Port,
            .RouterIsActive = info.RouterIsActive,
            .TargetNetwork = info.TargetNetwork,
            .TargetRouter = info.TargetRouter,
            .ConnectionIsSecure = info.ConnectionIsSecure
        }

        'Clients 
        Dim clients = info.Clients.GetAll
        ' Select is lazy; AddRange enumerates it and calls ToDto once per client.
        Dim cltDtos = clients.Select(Function(x) x.ToDto)
        dto.RegisteredClients.AddRange(cltDtos)
        Return dto
    End Function

    <Runtime.CompilerServices.Extension>
    Function ToDto(info As clsWSClientHostRouter) As RouterClientInfoDto
        Dim dto As New RouterClientInfoDto With {
            .ClientId = info.activeClient.WebSocketServiceID,
            .IsRouterClient = True,
            .ClientInformation = "Host connection to router",
            .IsHost = False,
            .ConnectionIsOpen = info.ConnectionUsable,
            .ConnectedSince = info.ConnectionOpenedTimestamp,
            .ConnectionClosed = info.ConnectionClosedTimestamp,
            .ConnectionState = info.ConnectionInformationEnumValue.GetEnumDescription,
            .LastSignal = info.LastTextFrameReceivedTimestamp,
            .LastRequest = info.LastRequest
        }

        Return dto
    End Function
End Module
