' Maps websocket message types to their wire strings through GetEnumDescription. It also lists the
' message types whose enum members are marked IgnoreWhenDebugging, checking each member through
' CanBeIgnoredWhenDebugging.
Imports System.Runtime.CompilerServices

Public Module WebsocketMessageTypeExtensions

    <Extension()>
    Public Function ForWebsocketMessage(type As clsCacheBase.WebsocketMessageType) As String

        Return type.GetEnumDescription

    End Function

End Module

Public Module WebsocketMessageHelper
    Public Iterator Function GetIgnorableWebsocketMethodsWhenDebugging() As IEnumerable(Of clsCacheBase.WebsocketMessageType)

        Dim values As Array = [Enum].GetValues(GetType(clsCacheBase.WebsocketMessageType))

        ' OfType turns the untyped Array from GetValues into typed values; with the enum shown,
        ' this yields viewerpingreq, hostpingansw, hostrouterpingreq and routerhostpingansw.
        For Each item In values.OfType(Of clsCacheBase.WebsocketMessageType)
            If CanBeIgnoredWhenDebugging(item) Then Yield item

        Next

    End Function
End Module

Public Class IgnoreWhenDebuggingAttribute
    Inherits Attribute

End Class
