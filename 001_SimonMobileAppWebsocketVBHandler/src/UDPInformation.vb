''' <summary>
''' Holds the UDP listen address and a string of cached IPs.
''' </summary>
Public Class UDPInformation
    Public Property ListenIP As String
    Public Property CachedIPs As String
End Class
