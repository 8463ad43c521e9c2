Imports System.ComponentModel

Public Enum WebsocketHostClientRequest

    ''' <summary>
    ''' Each request repeats its member name in both its Description and its WebsocketMethod
    ''' attribute.
    ''' </summary>
    <Description("whois")>
    <WebsocketVersion(5, 6, 0, 0)> <WebsocketMethod("whois")> whois
    <Description("servicerequest")>
    <WebsocketVersion(5, 6, 0, 0)> <WebsocketMethod("servicerequest")> servicerequest

End Enum
