''' <summary>
''' Provides method extensions for all enumeration members of "WebsocketHostClientRequest". These add additional information to the members like
''' the specified websocket request method or the API version that can be used.
''' </summary>
''' <remarks>
''' The Get-Prefix follows the convention for websockets. A Get-Method does not change the business model.
''' </remarks>
Public Module WebsocketHostClientRequestExtensions
    ' Functions to get additional information that is defined by attributes on the enum members

    ''' <summary>
    ''' Gets the <see cref="Version"/> defined on the supplied <see cref="WebsocketHostClientRequest"/> member
    ''' by applying the <see cref="WebsocketVersionAttribute"/> attribute.
    ''' </summary>
    ''' <param name="request">Whose <see cref="Version"/> should be returned.</param>
    ''' <returns>the <see cref="Version"/> the request supports.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function GetVersion(ByVal request As WebsocketHostClientRequest) As Version
        ' Unlike GetSimonControlName there is no fallback here. If GetEnumAttribute returns
        ' Nothing, reading Version throws NullReferenceException, so every member needs the
        ' attribute.
        Dim attr As WebsocketVersionAttribute = modEnumExtensions.GetEnumAttribute(Of WebsocketVersionAttribute)(request)
        Return attr.Version
    End Function

    ''' <summary>
    ''' Gets the Websocket method identifier for the supplied <see cref="WebsocketHostClientRequest"/> member
    ''' by applying the <see cref="WebsocketMethodAttribute"/> attribute.
    ''' </summary>
    ''' <param name="request">The <see cref="WebsocketHostClientRequest"/> of which to get the websocket method string.</param>
    ''' <returns>the websocket method the request uses.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function GetWebsocketMethod(ByVal request As WebsocketHostClientRequest) As String
        ' The same rule applies here: every member needs WebsocketMethodAttribute, or reading
        ' Method throws.
        Dim attr As WebsocketMethodAttribute = modEnumExtensions.GetEnumAttribute(Of WebsocketMethodAttribute)(request)
        Return attr.Method
    End Function
End Module
