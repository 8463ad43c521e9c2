Imports SiMon_Classes

''' <summary>
''' Determines the network name under which a host registers at the router.
''' </summary>
Public Class HostNetworkNameHelper
    ''' <summary>
    ''' Determines the effective host network name based on the routers original network
    ''' and the host's current startup settings.
    ''' </summary>
    ''' <param name="routerInfo">
    ''' Contains the target network assigned by the router.
    ''' </param>
    ''' <param name="startupSettings">
    ''' Provides host configuration such as silent mode and version.
    ''' </param>
    ''' <returns>
    ''' The anonymized network name in silent mode or for the default network,
    ''' otherwise the original router-assigned network name.
    ''' </returns>
    Public Shared Function GetHostNetworkName(routerInfo As RouterInformation, startupSettings As HostStartupSettings) As String

        Dim originalNetwork = routerInfo.TargetNetwork
        ' The match ignores case, so "SIMON" also counts as the default network. A Nothing
        ' TargetNetwork throws here.
        Dim isDefaultNetwork = originalNetwork.Equals("simon", StringComparison.InvariantCultureIgnoreCase)

        ' Only a host that is not silent and not on the default network keeps the router-assigned
        ' name.
        If startupSettings.Silent = False AndAlso Not isDefaultNetwork Then
            Return originalNetwork
        End If

        Dim anonymousName = BuildAnonymousHostName(startupSettings)

        Return anonymousName
    End Function

    Private Shared Function BuildAnonymousHostName(startupSettings As HostStartupSettings) As String

        Dim shortGuid = $"{Guid.NewGuid().ToString().Substring(0, 8)}"
        Dim v = startupSettings.HostVersion

        If v IsNot Nothing Then
            Dim version = $"{v.Major}.{v.Minor}.{v.Build}"
            Return $"host-{version}-{shortGuid}"
        End If

        Return $"host-{shortGuid}"
    End Function
End Class
