Imports System.Runtime.CompilerServices

Public Module WebsocketRequestHelper

    ''' <summary>
    ''' Returns the <see cref="DescriptionAttribute.Description"/> of <see cref="clsCacheBase.WebsocketMessageType"/> as String
    ''' </summary>
    ''' <returns></returns>
    <Extension()>
    Public Function ToWebsocketMethod(messageType As clsCacheBase.WebsocketMessageType) As String
        ' The description text comes from GetEnumDescription on the enum value.
        Return messageType.GetEnumDescription
    End Function

    ''' <summary>
    ''' Returns the <see cref="DescriptionAttribute.Description"/> of the input messageTypes as String
    ''' </summary>
    ''' <returns></returns>
    <Extension()>
    Public Iterator Function ToWebsocketMethods(messageTypes As clsCacheBase.WebsocketMessageType()) As IEnumerable(Of String)
        ' Runs lazily in array order; a Nothing array throws only when enumeration starts.
        For Each messageType In messageTypes
            Yield messageType.ToWebsocketMethod
        Next
    End Function

End Module
